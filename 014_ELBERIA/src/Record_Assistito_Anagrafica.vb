' Maps one patient row of seltaren_pazienti to an object and back, and removes a patient together
' with the rows of related tables. Reads go through Read, ReadByHasc or Search into Load_Record.
' Load_Record fills the fields, makes sure a linked Record_PaS row exists and, in a network
' archive (DB.Archivio_Rete not empty), decodes the text fields. Writes go through Insert or
' Update into setUpQuery, which codes those fields, captures them as SQL literals for
' query_builder and decodes them back. Each instance carries two identities: id_assistito is
' stored in the rowguid column, while the rowguid property is rebuilt from the coded hasc column
' and is the key used by related tables, the exemption lookup and the exemption-changed event.
' Exemptions are loaded lazily into one list and three dictionaries that GlobalEvents can clear.
Imports System.Xml.Serialization
Imports System.Linq

''' <summary>
''' One row of seltaren_pazienti. It holds identity, residence, domicile, contacts, guardians, consents
''' and the per-patient exemption views. In a network archive most text fields are encoded on save
''' and decoded on load. Dates, flags, cognome and nome are stored in plain text.
''' </summary>
<Serializable()> Public Class Record_Assistito_Anagrafica
  Inherits SerializableData
  Implements INetRecord
  Implements ICloneable
#Region "Dichiarazioni"
  ''' <summary>
  ''' Name of the table that every query here targets; it is also passed to getView, query_builder
  ''' and log_line as the table label.
  ''' </summary>
  Public Const TableName As String = "seltaren_pazienti"
  ''' <summary>
  ''' Patient key used by related tables in their codice column, by the exemption lookup and by the
  ''' exemption-changed event. No column holds it directly: the constructor generates it and
  ''' Load_Record rebuilds it from hasc, so it persists only through hasc.
  ''' </summary>
  Public Property rowguid As Guid Implements INetRecord.rowguid
  ''' <summary>
  ''' Coded form of rowguid, produced in the constructor and stored in the hasc column as held; code
  ''' and decode never touch it, so it is the same in local and network archives.
  ''' </summary>
  Public Property hasc As String
  ''' <summary>
  ''' Value written to and matched against the rowguid column. ReadByGuid, Read, Delete, the
  ''' cancellation row and the Record_PaS link all use this value, not the rowguid property.
  ''' </summary>
  Public Property id_assistito As Guid
  Public Property archivio As String
  ''' <summary>
  ''' Sent to the database only when setIdentityInsertON is True. Otherwise the INSERT leaves it
  ''' out, and the value the database stores is read back by the reload after a successful insert.
  ''' </summary>
  Public Property codice As Long
  ''' <summary>
  ''' cognome and nome are never passed to code or decode, so they are stored in plain text and
  ''' Search can compare them with the values as given.
  ''' </summary>
  Public Property cognome As String
  Public Property nome As String
  Public Property sesso As String
  Public Property stato_civile As String
  Public Property codice_fiscale As String
  Public Property numero_libretto As String
  ''' <summary>
  ''' Dates in this class use 1/1/1800 as the unset value, not Date.MinValue; eta, the exemption
  ''' checks and Search all test for it.
  ''' </summary>
  Public Property nascita_data As Date
  Public Property nascita_luogo As String
  Public Property nascita_luogo_codice As String
  Public Property nascita_luogo_ISTAT As String
  Public Property nascita_provincia As String
  Public Property nazionalita As String
  ''' <summary>
  ''' May hold six characters or fewer; nazionalita_codice_3 converts between the six-character form
  ''' and a three-character form.
  ''' </summary>
  Public Property nazionalita_codice As String
  ''' <summary>
  ''' Reading returns the last three characters of a six-character code and any other value
  ''' unchanged. Writing a three-character value prefixes "999", so setting "042" stores "999042"
  ''' and reading gives "042" back. Values of other lengths pass through both ways. The setter reads
  ''' value.Length, so it needs a value that is not Nothing. XmlIgnore keeps it out of XML, which
  ''' carries only nazionalita_codice.
  ''' </summary>
  <XmlIgnore()> Public Property nazionalita_codice_3 As String
    Get
      'in SOLE sono 3 cifre mentre negli archivi locali (e probabilmente in TS) sono 6
      If nazionalita_codice <> "" AndAlso nazionalita_codice.Length = 6 Then
        Return nazionalita_codice.Substring(3)
      Else
        Return nazionalita_codice
      End If
    End Get
    Set(ByVal value As String)
      If value.Length = 3 Then
        nazionalita_codice = "999" & value
      Else
        nazionalita_codice = value
      End If
    End Set
  End Property
  Public Property residenza_indirizzo As String
  Public Property residenza_indirizzo_civico As String
  Public Property residenza_comune As String
  Public Property residenza_comune_codice As String
  Public Property residenza_comune_ISTAT As String
  Public Property residenza_cap As String
  Public Property residenza_provincia As String
  Public Property residenza_telefono As String
  Public Property domicilio_indirizzo As String
  Public Property domicilio_indirizzo_civico As String
  Public Property domicilio_cap As String
  Public Property domicilio_comune As String
  Public Property domicilio_comune_codice As String
  Public Property domicilio_comune_ISTAT As String
  Public Property domicilio_provincia As String
  Public Property domicilio_telefono As String
  Public Property referente As String
  Public Property referente_telefono As String
  Public Property referente_cellulare As String
  Public Property referente_email As String
  Public Property referente_via As String
  Public Property referente_comune As String
  Public Property referente_provincia As String
  Public Property referente_tutore As String
  Public Property organizz As String
  Public Property organizz_telefono As String
  Public Property organizz_cellulare As String
  Public Property organizz_email As String
  Public Property organizz_via As String
  Public Property organizz_comune As String
  Public Property organizz_provincia As String
  Public Property organizz_tutore As String
  ''' <summary>
  ''' Neither filled by Load_Record nor written by setUpQuery, so its contents live only on this
  ''' instance and are lost on reload.
  ''' </summary>
  Public Property tags As New List(Of Record_Categorie_Statistiche)
  Public Property iscrizione_data As Date
  Public Property iscrizione_scadenza As Date
  Public Property revoca_data As Date
  Public Property revoca_causa As String
  Public Property privacy As String
  Public Property privacy_data As Date
  Public Property asl_appartenenza As String
  Public Property asl_assistenza As String
  Public Property tipo_ricetta As String
  Public Property parametro1 As String
  Public Property parametro2 As String
  Public Property parametro3 As String
  Public Property parametro4 As String
  Public Property parametro5 As String
  Public Property fuori_regione As String
  Public Property id_straniero As String
  Public Property id_ue As String
  Public Property assicurazione_estero As String
  Public Property tessera_europea As String
  Public Property tessera_europea_scadenza As Date
  Public Property stato_ue As String
  Public Property esenzione_patologia As String
  Public Property privato As String
  ''' <summary>
  ''' Insert sets inserimento_data to Now when saving, so a date set on the instance beforehand is
  ''' not kept; inserimento_medico is kept only when not empty.
  ''' </summary>
  Public Property inserimento_data As Date Implements INetRecord.inserimento_data
  Public Property inserimento_medico As String Implements INetRecord.inserimento_medico 'medico proprietario del record
  ''' <summary>
  ''' Insert, Update and Delete stamp this field with Now, and aggiornamento_medico with
  ''' DB.CodiceFiscaleUtente, before they build their statement.
  ''' </summary>
  Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
  Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico 'medico responsabile dell'aggiornamento (solo cognome e codice ente in coda alla stringa, senza nome)
  ''' <summary>
  ''' Coder used for hasc and for the coded fields. For hasc the call runs between saveKey and
  ''' restoreKey with the second argument True; the other fields use False with no key swap. Clones
  ''' made by clone share this object.
  ''' </summary>
  Private mySec As New Security
  Public Property consenso_sole As String
  Public Property data_consenso_sole As Date
  ''' <summary>
  ''' Unset as 1/1/1800 by the constructor; it is loaded and saved as is, never coded.
  ''' </summary>
  Public Property data_revoca_sole As Date
  Public Property numero_consenso_sole As String
  Public Property raccolto_consenso_sole As String
  Public Property livello_consenso_sole As String
  Public Property email As String
  Public Property medico_curante As String
  Public Property consenso_rete As String
  Public Property data_consenso_rete As Date
  Public Property cellulare As String

  Public Property consenso_gestione As String 'N/S
  Public Property segnala_visita_diabete As String
  Public Property data_consenso_gestione As Date
  Public Property ultima_visita_diabete As Date
  Public Property prossima_visita_diabete As Date
  ''' <summary>
  ''' Held as text, but Load_Record reads it with getIntegerValue and setUpQuery writes it with
  ''' SQLInteger. It must hold a whole number when saved, or the implicit conversion fails; the
  ''' constructor sets "12".
  ''' </summary>
  Public Property periodo_visita_diabete As String
  Public Property scheda_1 As String
  Public Property scheda_2 As String
  Public Property scheda_3 As String
  Public Property scheda_4 As String
  Public Property scheda_5 As String
  Public Property SISS_data_ultimo_aggiornamento As Date
  ''' <summary>
  ''' Loaded from the row, but the instance value is never saved. setUpQuery writes Now in a network
  ''' archive and leaves the column out otherwise.
  ''' </summary>
  Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
  Public Property ussl As String
  Public Property diabete_fine_GI As Date
  Public Property diabete_fine_GI_motivo As String
  Public Property oscuramento_dati As String
  Public Property consenso_sperimentazioni As String
  Public Property data_consenso_sperimentazioni As Date
  Public Property consenso_tutore_rilasciante As String
  Public Property consenso_FSE As String
  Public Property data_consenso_FSE As Date

  ''' <summary>
  ''' Boolean here but stored as text: setUpQuery writes it through BoolToString and Load_Record
  ''' reads it through StringToBool. The constructor leaves it False.
  ''' </summary>
  Public Property consenso_GDPR As Boolean
  Public Property data_consenso_GDPR As Date

  ''' <summary>
  ''' Connection remembered by Load_Record. The exemption getters fill it from GB.MyDB when it is
  ''' still Nothing, while ricarica_esenzioni itself queries GB.MyDB.
  ''' </summary>
  Friend myDB As SQL

  ''' <summary>
  ''' Evento associato all'eliminazione di un paziente
  ''' </summary>
  Private Event ActionPazienteElimina()

  ''' <summary>
  ''' Singleton event source. Its esenzioniPazienteAggiornateEvn event is handled further down to
  ''' drop the cached exemptions of this instance.
  ''' </summary>
  Private WithEvents eventsPool As GlobalEvents = GlobalEvents.Instance
#End Region

#Region " INetRecord implementation"
  ''' <summary>
  ''' The table name is held per instance, but every query in this class names seltaren_pazienti
  ''' directly.
  ''' </summary>
  Private _myTableName As String = TableName
  Private ReadOnly Property INetRecord_TableName As String Implements INetRecord.TableName
    Get
      Return _myTableName
    End Get
  End Property

  ''' <summary>
  ''' Outcome of the last operation. It holds what DB calls return, or a value set here: "NF" when
  ''' no row is found, "KO" when Load_Record gets an empty view. Most methods both store and return
  ''' it. The constructor sets "NF".
  ''' </summary>
  <XmlIgnore()> Public Property rc As String Implements INetRecord.rc
  ''' <summary>
  ''' Cognome e Nome separati da spazio
  ''' </summary>
  <XmlIgnore()> ReadOnly Property cognome_e_nome As String
    Get
      Return cognome & " " & nome
    End Get
  End Property

  ''' <summary>
  ''' Calcola l'eta del paziente attuale e lo restituisce come integer
  ''' </summary>
  <XmlIgnore()> ReadOnly Property eta As Integer
    Get
      ' 1/1/1800 marks an unknown birth date, so the age is -1 rather than a computed value;
      ' callers must allow for a negative result.
      If nascita_data = #1/1/1800# Then
        Return -1
      Else
        Return calcola_eta(nascita_data, Date.MinValue)
      End If
    End Get
  End Property

  Private _esenzioni As List(Of Record_Esenzione)
  ''' <summary>
  ''' Returns the cached list itself, not a copy, so changes made by callers stay in the cache until
  ''' the next reload.
  ''' </summary>
  <XmlIgnore()> ReadOnly Property esenzioni As List(Of Record_Esenzione)
    Get
      If myDB Is Nothing Then myDB = GB.MyDB
      ' Each getter checks only its own cache, but a reload rebuilds all four collections
      ' together, so they always come from the same read.
      If _esenzioni Is Nothing Then ricarica_esenzioni()
      Return _esenzioni
    End Get
  End Property

  Private _esenzioni_applicabili As Dictionary(Of String, Record_Esenzione)
  ''' <summary>
  ''' Holds exemptions whose code is regionally valid and not past the exemption's own scadenza. The
  ''' dictionary is keyed by codice_ssn.
  ''' </summary>
  <XmlIgnore()> ReadOnly Property esenzioni_applicabili As Dictionary(Of String, Record_Esenzione)
    Get
      If myDB Is Nothing Then myDB = GB.MyDB
      If _esenzioni_applicabili Is Nothing Then ricarica_esenzioni()
      ' Each call builds a new dictionary whose values are copies made with shallowCopy, so a
      ' caller can change or remove entries without touching the cache.
      Return _esenzioni_applicabili.ToDictionary(Function(x) x.Key, Function(x) CType(x.Value.shallowCopy, Record_Esenzione))
    End Get
  End Property

  Private _esenzioni_scadute As Dictionary(Of String, Record_Esenzione)
  ''' <summary>
  ''' Same copy-on-read as esenzioni_applicabili. It holds exemptions whose code is regionally valid
  ''' but whose own scadenza has passed.
  ''' </summary>
  <XmlIgnore()> ReadOnly Property esenzioni_scadute As Dictionary(Of String, Record_Esenzione)
    Get
      If myDB Is Nothing Then myDB = GB.MyDB
      If _esenzioni_scadute Is Nothing Then ricarica_esenzioni()
      Return _esenzioni_scadute.ToDictionary(Function(x) x.Key, Function(x) CType(x.Value.shallowCopy, Record_Esenzione))
    End Get
  End Property

  Private _esenzioni_non_valide As Dictionary(Of String, Record_Esenzione)
  ''' <summary>
  ''' Same copy-on-read. It holds every other exemption: not flagged valida, code missing from the
  ''' code table, or code outside its validity window.
  ''' </summary>
  <XmlIgnore()> ReadOnly Property esenzioni_non_valide As Dictionary(Of String, Record_Esenzione)
    Get
      If myDB Is Nothing Then myDB = GB.MyDB
      If _esenzioni_non_valide Is Nothing Then ricarica_esenzioni()
      Return _esenzioni_non_valide.ToDictionary(Function(x) x.Key, Function(x) CType(x.Value.shallowCopy, Record_Esenzione))
    End Get
  End Property

  ''' <summary>
  ''' Rebuilds the list and the three dictionaries from the exemptions read for rowguid through
  ''' GB.MyDB. Each exemption lands in exactly one dictionary, chosen by two flags:
  ''' is_valida_regione, then is_scaduta. The collections are created before the read, so if the
  ''' read throws the getters find empty collections, not Nothing, until the next reload.
  ''' </summary>
  Sub ricarica_esenzioni()
    _esenzioni = New List(Of Record_Esenzione)
    _esenzioni_applicabili = New Dictionary(Of String, Record_Esenzione)
    _esenzioni_non_valide = New Dictionary(Of String, Record_Esenzione)
    _esenzioni_scadute = New Dictionary(Of String, Record_Esenzione)
    ' The list takes the values of the returned dictionary, so the order of the loop below is the
    ' order of its Values.
    _esenzioni = Record_Esenzione.get_lista_esenzioni_paziente(Me.rowguid, GB.MyDB).Values.ToList
    If _esenzioni.Count > 0 Then
      For Each esenzione As Record_Esenzione In _esenzioni
        Dim is_valida_regione As Boolean = False
        Dim is_scaduta As Boolean = False
        Dim lista As Dictionary(Of String, Record_Esenzione)
        ' The code table is consulted only for exemptions flagged valida on the patient; one
        ' flagged False skips the lookup and ends in esenzioni_non_valide.
        If esenzione.valida = True Then
          Dim rec_codici As New Record_tab_esenzioni
          ' Looks the code up in Record_tab_esenzioni. Any rc other than "OK", for example a code
          ' missing from the table, leaves the exemption not regionally valid.
          rec_codici.ReadBySSN(esenzione.codice_ssn, GB.MyDB, True)
          If rec_codici.rc = "OK" Then
            ' The code counts as valid when its own valida flag is "S" and today lies from
            ' inizio_validita up to, but not including, fine_validita; 1/1/1800 at either end
            ' means no limit. For example, inizio 1/1/1800 with fine tomorrow passes, but fine
            ' equal to today fails. These And/Or operators do not short-circuit, so every
            ' comparison is evaluated.
            If rec_codici.valida = "S" And (rec_codici.inizio_validita <= Today Or rec_codici.inizio_validita = #1/1/1800#) And (rec_codici.fine_validita > Today Or rec_codici.fine_validita = #1/1/1800#) Then
              is_valida_regione = True
            End If
          End If
        End If
        If is_valida_regione Then
          ' Expiry is judged only for regionally valid exemptions, so an expired one whose code is
          ' not valid is classed as non valid, not as expired. A scadenza of 1/1/1800 means no
          ' expiry, and a scadenza equal to today is still applicable.
          If esenzione.scadenza < Today And esenzione.scadenza <> #1/1/1800# Then
            is_scaduta = True
          End If
        End If
        ' Applicable needs valid and not expired. is_scaduta can be True only when the code is
        ' valid, so the ElseIf catches exactly the valid but expired case, and everything else
        ' falls to non valid.
        If is_valida_regione = True And is_scaduta = False Then
          lista = _esenzioni_applicabili
        ElseIf is_scaduta = True Then
          lista = _esenzioni_scadute
        Else
          lista = _esenzioni_non_valide
        End If
        ' Keyed by codice_ssn, so when several exemptions with the same code fall in the same
        ' dictionary only the last one enumerated is kept. The same code can still appear once in
        ' each dictionary, and the full list keeps all of them.
        If lista.ContainsKey(esenzione.codice_ssn) Then
          lista(esenzione.codice_ssn) = esenzione
        Else
          lista.Add(esenzione.codice_ssn, esenzione)
        End If
      Next
    End If
  End Sub
#End Region

#Region "New"
  ''' <summary>
  ''' Prepares a record ready for Insert. rowguid and id_assistito get two independent new Guids,
  ''' hasc is derived from rowguid, text fields start empty, flags start at "N", dates at 1/1/1800
  ''' and rc at "NF". consenso_sperimentazioni, consenso_tutore_rilasciante, consenso_FSE,
  ''' consenso_GDPR and their dates are not set here and keep their type defaults (Nothing, False or
  ''' Date's default, not 1/1/1800).
  ''' </summary>
  Public Sub New()
    MyBase.New()
    Me.rowguid = Guid.NewGuid
    Me.id_assistito = Guid.NewGuid
    ' Load_Record turns hasc back into rowguid with the same sequence: saveKey, then the coder
    ' with True, then restoreKey. Both places must stay in step.
    Me.mySec.saveKey()
    Me.hasc = Me.mySec.code(Me.rowguid.ToString, True)
    Me.mySec.restoreKey()
    Me.codice = 0
    Me.archivio = ""
    Me.cognome = ""
    Me.nome = ""
    Me.sesso = "M"
    Me.stato_civile = ""
    Me.codice_fiscale = ""
    Me.numero_libretto = ""
    Me.nascita_luogo = ""
    Me.nascita_luogo_codice = ""
    Me.nascita_luogo_ISTAT = ""
    Me.nascita_provincia = ""
    Me.nazionalita = ""
    Me.nazionalita_codice = ""
    Me.residenza_indirizzo = ""
    Me.residenza_indirizzo_civico = ""
    Me.residenza_comune = ""
    Me.residenza_comune_codice = ""
    Me.residenza_comune_ISTAT = ""
    Me.residenza_cap = ""
    Me.residenza_provincia = ""
    Me.residenza_telefono = ""
    Me.domicilio_indirizzo = ""
    Me.domicilio_indirizzo_civico = ""
    Me.domicilio_comune = ""
    Me.domicilio_comune_codice = ""
    Me.domicilio_comune_ISTAT = ""
    Me.domicilio_cap = ""
    Me.domicilio_provincia = ""
    Me.domicilio_telefono = ""
    Me.referente = ""
    Me.referente_telefono = ""
    Me.referente_cellulare = ""
    Me.referente_email = ""
    Me.referente_via = ""
    Me.referente_comune = ""
    Me.referente_provincia = ""
    Me.referente_tutore = "N"
    Me.organizz = ""
    Me.organizz_telefono = ""
    Me.organizz_cellulare = ""
    Me.organizz_email = ""
    Me.organizz_via = ""
    Me.organizz_comune = ""
    Me.organizz_provincia = ""
    Me.organizz_tutore = "N"
    Me.revoca_causa = ""
    Me.privacy = "N"
    Me.asl_appartenenza = ""
    Me.asl_assistenza = ""
    Me.tipo_ricetta = ""
    Me.inserimento_medico = ""
    Me.aggiornamento_medico = ""
    Me.nascita_data = #1/1/1800#
    Me.iscrizione_data = #1/1/1800#
    Me.iscrizione_scadenza = #1/1/1800#
    Me.revoca_data = #1/1/1800#
    Me.privacy_data = #1/1/1800#
    Me.inserimento_data = Now
    Me.aggiornamento_data = Now
    Me.parametro1 = ""
    Me.parametro2 = ""
    Me.parametro3 = ""
    Me.parametro4 = ""
    Me.parametro5 = ""
    Me.fuori_regione = "N"
    Me.id_straniero = ""
    Me.id_ue = ""
    Me.assicurazione_estero = ""
    Me.tessera_europea = ""
    Me.tessera_europea_scadenza = #1/1/1800#
    Me.stato_ue = ""
    Me.esenzione_patologia = "N"
    Me.privato = "N"
    Me.consenso_sole = "N"
    Me.data_consenso_sole = #1/1/1800#
    Me.data_revoca_sole = #1/1/1800#
    Me.numero_consenso_sole = ""
    Me.raccolto_consenso_sole = ""
    Me.livello_consenso_sole = ""
    Me.cellulare = ""
    Me.email = ""
    ' Defaults to GB.MyDB.CodiceFiscaleUtente, or to empty when no global connection is set.
    Me.medico_curante = If(GB.MyDB Is Nothing, "", GB.MyDB.CodiceFiscaleUtente)
    ' The default consent comes from obj_Parametri. Only "S" gets today's date; any other value
    ' leaves the date unset.
    Me.consenso_rete = obj_Parametri.paziente_default_consenso_rete
    If Me.consenso_rete = "S" Then
      Me.data_consenso_rete = Today
    Else
      Me.data_consenso_rete = #1/1/1800#
    End If
    Me.SISS_data_ultimo_aggiornamento = #1/1/1800#

    Me.consenso_gestione = "N"
    Me.segnala_visita_diabete = "N"
    Me.data_consenso_gestione = #1/1/1800#
    Me.ultima_visita_diabete = #1/1/1800#
    Me.prossima_visita_diabete = #1/1/1800#
    Me.periodo_visita_diabete = "12"
    Me.scheda_1 = "N"
    Me.scheda_2 = "N"
    Me.scheda_3 = "N"
    Me.scheda_4 = "N"
    Me.scheda_5 = "N"
    Me.ussl = ""
    Me.ultima_sincronizzazione = #1/1/1800#
    Me.diabete_fine_GI = #1/1/1800#
    Me.diabete_fine_GI_motivo = ""
    Me.oscuramento_dati = ""

    ' This Record_PaS exists only in memory at first. Its row is created by Load_Record on the
    ' first load that does not find it.
    Me.recPas = New Record_PaS(id_assistito)
    Me.rc = "NF"
  End Sub

  ''' <summary>
  ''' Codifica tutto il contenuto del record
  ''' VA FATTA SOLO SE sessione = Rete
  ''' </summary>
  Public Sub code() Implements INetRecord.code
    ' Each listed field is replaced in place by its coded form, so after this call the instance
    ' holds stored values, not readable ones; setUpQuery calls decode right after capturing them.
    ' Fields not in this list are saved as held, among them cognome, nome, sesso, archivio,
    ' tipo_ricetta, ussl, the flags and every date. Calling it twice without decode in between
    ' codes the values twice.
    Me.stato_civile = Me.mySec.code(Me.stato_civile, False)
    Me.codice_fiscale = Me.mySec.code(Me.codice_fiscale, False)
    Me.numero_libretto = Me.mySec.code(Me.numero_libretto, False)
    Me.nascita_luogo = Me.mySec.code(Me.nascita_luogo, False)
    Me.nascita_luogo_codice = Me.mySec.code(Me.nascita_luogo_codice, False)
    Me.nascita_luogo_ISTAT = Me.mySec.code(Me.nascita_luogo_ISTAT, False)
    Me.nascita_provincia = Me.mySec.code(Me.nascita_provincia, False)
    Me.nazionalita = Me.mySec.code(Me.nazionalita, False)
    ' Only this field is trimmed before coding, so surrounding spaces are gone after a save and
    ' reload.
    Me.nazionalita_codice = Me.mySec.code(Me.nazionalita_codice.Trim, False)
    Me.residenza_indirizzo = Me.mySec.code(Me.residenza_indirizzo, False)
    Me.residenza_indirizzo_civico = Me.mySec.code(Me.residenza_indirizzo_civico, False)
    Me.residenza_comune = Me.mySec.code(Me.residenza_comune, False)
    Me.residenza_comune_codice = Me.mySec.code(Me.residenza_comune_codice, False)
    Me.residenza_comune_ISTAT = Me.mySec.code(Me.residenza_comune_ISTAT, False)
    Me.residenza_cap = Me.mySec.code(Me.residenza_cap, False)
    Me.residenza_provincia = Me.mySec.code(Me.residenza_provincia, False)
    Me.residenza_telefono = Me.mySec.code(Me.residenza_telefono, False)
    Me.domicilio_indirizzo = Me.mySec.code(Me.domicilio_indirizzo, False)
    Me.domicilio_indirizzo_civico = Me.mySec.code(Me.domicilio_indirizzo_civico, False)
    Me.domicilio_comune = Me.mySec.code(Me.domicilio_comune, False)
    Me.domicilio_comune_codice = Me.mySec.code(Me.domicilio_comune_codice, False)
    Me.domicilio_comune_ISTAT = Me.mySec.code(Me.domicilio_comune_ISTAT, False)
    Me.domicilio_cap = Me.mySec.code(Me.domicilio_cap, False)
    Me.domicilio_provincia = Me.mySec.code(Me.domicilio_provincia, False)
    Me.domicilio_telefono = Me.mySec.code(Me.domicilio_telefono, False)
    Me.referente = Me.mySec.code(Me.referente, False)
    Me.referente_telefono = Me.mySec.code(Me.referente_telefono, False)
    Me.referente_cellulare = Me.mySec.code(Me.referente_cellulare, False)
    Me.referente_email = Me.mySec.code(Me.referente_email, False)
    Me.referente_via = Me.mySec.code(Me.referente_via, False)
    Me.referente_comune = Me.mySec.code(Me.referente_comune, False)
    Me.referente_provincia = Me.mySec.code(Me.referente_provincia, False)
    Me.organizz = Me.mySec.code(Me.organizz, False)
    Me.organizz_telefono = Me.mySec.code(Me.organizz_telefono, False)
    Me.organizz_cellulare = Me.mySec.code(Me.organizz_cellulare, False)
    Me.organizz_email = Me.mySec.code(Me.organizz_email, False)
    Me.organizz_via = Me.mySec.code(Me.organizz_via, False)
    Me.organizz_comune = Me.mySec.code(Me.organizz_comune, False)
    Me.organizz_provincia = Me.mySec.code(Me.organizz_provincia, False)
    Me.revoca_causa = Me.mySec.code(Me.revoca_causa, False)
    Me.asl_appartenenza = Me.mySec.code(Me.asl_appartenenza, False)
    Me.asl_assistenza = Me.mySec.code(Me.asl_assistenza, False)
    Me.parametro1 = Me.mySec.code(Me.parametro1, False)
    Me.parametro2 = Me.mySec.code(Me.parametro2, False)
    Me.parametro3 = Me.mySec.code(Me.parametro3, False)
    Me.parametro4 = Me.mySec.code(Me.parametro4, False)
    Me.parametro5 = Me.mySec.code(Me.parametro5, False)
    Me.id_straniero = Me.mySec.code(Me.id_straniero, False)
    Me.id_ue = Me.mySec.code(Me.id_ue, False)
    Me.assicurazione_estero = Me.mySec.code(Me.assicurazione_estero, False)
    Me.tessera_europea = Me.mySec.code(Me.tessera_europea, False)
    Me.email = Me.mySec.code(Me.email, False)
    Me.cellulare = Me.mySec.code(Me.cellulare, False)
    Me.medico_curante = Me.mySec.code(Me.medico_curante, False)
    Me.numero_consenso_sole = Me.mySec.code(Me.numero_consenso_sole, False)
  End Sub

  ''' <summary>
  ''' Decodifica tutto il contenuto del record
  ''' VA FATTA SOLO SE sessione = Rete
  ''' </summary>
  Public Sub decode() Implements INetRecord.decode
    ' Reverses code over the same list of fields. It must be applied only to values that code
    ' produced, as Load_Record does for network rows and setUpQuery does right after capturing the
    ' coded values.
    Me.stato_civile = Me.mySec.decode(Me.stato_civile, False)
    Me.codice_fiscale = Me.mySec.decode(Me.codice_fiscale, False)
    Me.numero_libretto = Me.mySec.decode(Me.numero_libretto, False)
    Me.nascita_luogo = Me.mySec.decode(Me.nascita_luogo, False)
    Me.nascita_luogo_codice = Me.mySec.decode(Me.nascita_luogo_codice, False)
    Me.nascita_luogo_ISTAT = Me.mySec.decode(Me.nascita_luogo_ISTAT, False)
    Me.nascita_provincia = Me.mySec.decode(Me.nascita_provincia, False)
    Me.nazionalita = Me.mySec.decode(Me.nazionalita, False)
    Me.nazionalita_codice = Me.mySec.decode(Me.nazionalita_codice, False)
    Me.residenza_indirizzo = Me.mySec.decode(Me.residenza_indirizzo, False)
    Me.residenza_indirizzo_civico = Me.mySec.decode(Me.residenza_indirizzo_civico, False)
    Me.residenza_comune = Me.mySec.decode(Me.residenza_comune, False)
    Me.residenza_comune_codice = Me.mySec.decode(Me.residenza_comune_codice, False)
    Me.residenza_comune_ISTAT = Me.mySec.decode(Me.residenza_comune_ISTAT, False)
    Me.residenza_cap = Me.mySec.decode(Me.residenza_cap, False)
    Me.residenza_provincia = Me.mySec.decode(Me.residenza_provincia, False)
    Me.residenza_telefono = Me.mySec.decode(Me.residenza_telefono, False)
    Me.domicilio_indirizzo = Me.mySec.decode(Me.domicilio_indirizzo, False)
    Me.domicilio_indirizzo_civico = Me.mySec.decode(Me.domicilio_indirizzo_civico, False)
    Me.domicilio_comune = Me.mySec.decode(Me.domicilio_comune, False)
    Me.domicilio_comune_codice = Me.mySec.decode(Me.domicilio_comune_codice, False)
    Me.domicilio_comune_ISTAT = Me.mySec.decode(Me.domicilio_comune_ISTAT, False)
    Me.domicilio_cap = Me.mySec.decode(Me.domicilio_cap, False)
    Me.domicilio_provincia = Me.mySec.decode(Me.domicilio_provincia, False)
    Me.domicilio_telefono = Me.mySec.decode(Me.domicilio_telefono, False)
    Me.referente = Me.mySec.decode(Me.referente, False)
    Me.referente_telefono = Me.mySec.decode(Me.referente_telefono, False)
    Me.referente_cellulare = Me.mySec.decode(Me.referente_cellulare, False)
    Me.referente_email = Me.mySec.decode(Me.referente_email, False)
    Me.referente_via = Me.mySec.decode(Me.referente_via, False)
    Me.referente_comune = Me.mySec.decode(Me.referente_comune, False)
    Me.referente_provincia = Me.mySec.decode(Me.referente_provincia, False)
    Me.organizz = Me.mySec.decode(Me.organizz, False)
    Me.organizz_telefono = Me.mySec.decode(Me.organizz_telefono, False)
    Me.organizz_cellulare = Me.mySec.decode(Me.organizz_cellulare, False)
    Me.organizz_email = Me.mySec.decode(Me.organizz_email, False)
    Me.organizz_via = Me.mySec.decode(Me.organizz_via, False)
    Me.organizz_comune = Me.mySec.decode(Me.organizz_comune, False)
    Me.organizz_provincia = Me.mySec.decode(Me.organizz_provincia, False)
    Me.revoca_causa = Me.mySec.decode(Me.revoca_causa, False)
    Me.asl_appartenenza = Me.mySec.decode(Me.asl_appartenenza, False)
    Me.asl_assistenza = Me.mySec.decode(Me.asl_assistenza, False)
    Me.parametro1 = Me.mySec.decode(Me.parametro1, False)
    Me.parametro2 = Me.mySec.decode(Me.parametro2, False)
    Me.parametro3 = Me.mySec.decode(Me.parametro3, False)
    Me.parametro4 = Me.mySec.decode(Me.parametro4, False)
    Me.parametro5 = Me.mySec.decode(Me.parametro5, False)
    Me.id_straniero = Me.mySec.decode(Me.id_straniero, False)
    Me.id_ue = Me.mySec.decode(Me.id_ue, False)
    Me.assicurazione_estero = Me.mySec.decode(Me.assicurazione_estero, False)
    Me.tessera_europea = Me.mySec.decode(Me.tessera_europea, False)
    Me.email = Me.mySec.decode(Me.email, False)
    Me.cellulare = Me.mySec.decode(Me.cellulare, False)
    Me.medico_curante = Me.mySec.decode(Me.medico_curante, False)
    Me.numero_consenso_sole = Me.mySec.decode(Me.numero_consenso_sole, False)
  End Sub

  ''' <summary>
  ''' Aggiorna i campi inserimento_data e inserimento_medico prima di inserire
  ''' </summary>
  Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True, Optional ByVal setIdentityInsertON As Boolean = False) As String
    ' An owner already set on the instance is kept; otherwise the current user becomes the owner.
    ' The insertion date is always reset to Now.
    If Me.inserimento_medico = "" Then Me.inserimento_medico = DB.CodiceFiscaleUtente
    Me.inserimento_data = Now
    Me.aggiornamento_medico = DB.CodiceFiscaleUtente
    Me.aggiornamento_data = Now

    ' The save is logged according to loggable, which is passed on to InsertNet.
    Me.rc = Me.InsertNet(DB, loggable, setIdentityInsertON)
    ' A failed insert returns the DB result without reloading, so the instance keeps its values,
    ' which are plain text again after setUpQuery.
    If Me.rc <> "OK" Then Return Me.rc

    ' With identity insert the reload is skipped. Otherwise the row is read back by id_assistito,
    ' which refreshes codice and, through Load_Record, may create the Record_PaS row; InsertNet
    ' has already read the row once on success.
    If Not setIdentityInsertON Then Me.rc = Me.ReadByGuid(Me.id_assistito, DB)

    Return Me.rc

  End Function

  ''' <summary>
  ''' Builds the INSERT, which codes and decodes the fields in a network archive, runs it and logs
  ''' it with inserimento_data as the timestamp. On success it reloads the row by id_assistito
  ''' unless identity insert was requested. The log call runs whatever the command returned and
  ''' receives its rc.
  ''' </summary>
  Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True, Optional ByVal setIdentityInsertON As Boolean = False) As String
    Dim mySql As String = getInsertQuery(DB, setIdentityInsertON)
    Me.rc = DB.ExecCommand(mySql)
    log_line.scrivi_log(Me.inserimento_data, Me.TableName, Me.rowguid, mySql, Me.rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
    If Me.rc = "OK" Then
      If Not setIdentityInsertON Then Me.rc = Me.ReadByGuid(Me.id_assistito, DB)
    End If
    Return Me.rc
  End Function

  ''' <summary>
  ''' Aggiorna i campi aggiornamento_data e aggiornamento_medico prima di aggiornare
  ''' </summary>
  Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
    Me.aggiornamento_data = Now
    Me.aggiornamento_medico = DB.CodiceFiscaleUtente

    ' Update always runs the statement, because return_script is passed as False; the script-only
    ' mode is reached only by calling UpdateNet directly.
    Me.rc = Me.UpdateNet(DB, False, loggable)
    Return Me.rc
  End Function

  ''' <summary>
  ''' The statement comes from query_builder.upsertQuery. With return_script True it returns that
  ''' text plus ";" and neither runs nor logs it. Building the text still codes and decodes the
  ''' fields and, in a network archive, puts the build time into ultima_sincronizzazione in the SQL.
  ''' </summary>
  Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
    Dim mySql As String = getUpsertQuery(DB, False)
    If return_script Then
      Return mySql & ";"
    Else
      ' The log uses aggiornamento_data, so a direct call without Update logs whatever date the
      ' instance already holds.
      Me.rc = DB.ExecCommand(mySql)
      log_line.scrivi_log(Me.aggiornamento_data, Me.TableName, Me.rowguid, mySql, Me.rc, loggable, GB.log_updates, GB.log_updates_file, DB)
      Return Me.rc
    End If
  End Function

  ''' <summary>
  ''' Carica il contenuto del DataView nel Record 
  ''' I dati vengono decodificati, a seconda delle impostazioni nel DB
  ''' Se il DataView contiene più righe, viene usata la prima come base
  ''' </summary>
  ''' <param name="Dw">
  ''' DataView da cui caricare i dati
  ''' </param>
  Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
    ' Callers must pass a riga below Dw.Count; only emptiness is checked here. An empty view
    ' yields "KO" rather than "NF".
    If Dw.Count > 0 Then  'se il dataview contiene almeno 1 riga
      Me.myDB = DB
      ' A null rowguid column leaves id_assistito at the value from the constructor or the
      ' previous load.
      If Not IsDBNull(Dw.Item(riga)("rowguid")) Then Me.id_assistito = Dw.Item(riga)("rowguid")
      Me.hasc = Dw.getStringValue(riga, "hasc", True)
      Dim decoded_hasc As String
      ' hasc is decoded with the constructor's key sequence and wrapped in braces for the Guid
      ' constructor. A hasc that does not decode to a GUID string makes New Guid throw before any
      ' further field is loaded.
      mySec.saveKey()
      decoded_hasc = mySec.decode(Me.hasc, True)
      mySec.restoreKey()
      Me.rowguid = New Guid("{" & decoded_hasc & "}")
      Me.archivio = Dw.getStringValue(riga, "archivio", True)
      ' getIntegerValue supplies the number, which widens to Long.
      Me.codice = Dw.getIntegerValue(riga, "codice")
      Me.cognome = Dw.getStringValue(riga, "cognome", True)
      Me.nome = Dw.getStringValue(riga, "nome", True)
      Me.nascita_luogo = Dw.getStringValue(riga, "nascita_luogo", True)
      Me.nascita_luogo_codice = Dw.getStringValue(riga, "nascita_luogo_codice", True)
      Me.nascita_luogo_ISTAT = Dw.getStringValue(riga, "nascita_luogo_ISTAT", True)
      Me.nascita_provincia = Dw.getStringValue(riga, "nascita_provincia", True)
      Me.nascita_data = Dw.getDateTimeValue(riga, "nascita_data")
      Me.nazionalita = Dw.getStringValue(riga, "nazionalita", True)
      Me.nazionalita_codice = Dw.getStringValue(riga, "nazionalita_codice", True)
      Me.sesso = Dw.getStringValue(riga, "sesso", True)
      Me.stato_civile = Dw.getStringValue(riga, "stato_civile", True)
      Me.codice_fiscale = Dw.getStringValue(riga, "codice_fiscale", True)
      Me.numero_libretto = Dw.getStringValue(riga, "numero_libretto", True)
      Me.residenza_comune = Dw.getStringValue(riga, "residenza_comune", True)
      Me.residenza_comune_codice = Dw.getStringValue(riga, "residenza_comune_codice", True)
      Me.residenza_comune_ISTAT = Dw.getStringValue(riga, "residenza_comune_ISTAT", True)
      Me.residenza_provincia = Dw.getStringValue(riga, "residenza_provincia", True)
      Me.residenza_cap = Dw.getStringValue(riga, "residenza_cap", True)
      Me.residenza_indirizzo = Dw.getStringValue(riga, "residenza_indirizzo", True)
      Me.residenza_indirizzo_civico = Dw.getStringValue(riga, "residenza_indirizzo_civico", True)
      Me.residenza_telefono = Dw.getStringValue(riga, "residenza_telefono", True)
      Me.domicilio_comune = Dw.getStringValue(riga, "domicilio_comune", True)
      Me.domicilio_comune_codice = Dw.getStringValue(riga, "domicilio_comune_codice", True)
      Me.domicilio_comune_ISTAT = Dw.getStringValue(riga, "domicilio_comune_ISTAT", True)
      Me.domicilio_provincia = Dw.getStringValue(riga, "domicilio_provincia", True)
      Me.domicilio_cap = Dw.getStringValue(riga, "domicilio_cap", True)
      Me.domicilio_indirizzo = Dw.getStringValue(riga, "domicilio_indirizzo", True)
      Me.domicilio_indirizzo_civico = Dw.getStringValue(riga, "domicilio_indirizzo_civico", True)
      Me.domicilio_telefono = Dw.getStringValue(riga, "domicilio_telefono", True)
      Me.referente = Dw.getStringValue(riga, "referente", True)
      Me.referente_telefono = Dw.getStringValue(riga, "referente_telefono", True)
      Me.referente_cellulare = Dw.getStringValue(riga, "referente_cellulare", True)
      Me.referente_email = Dw.getStringValue(riga, "referente_email", True)
      Me.referente_via = Dw.getStringValue(riga, "referente_via", True)
      Me.referente_comune = Dw.getStringValue(riga, "referente_comune", True)
      Me.referente_provincia = Dw.getStringValue(riga, "referente_provincia", True)
      Me.referente_tutore = Dw.getStringValue(riga, "referente_tutore", True)
      Me.organizz = Dw.getStringValue(riga, "organizz", True)
      Me.organizz_telefono = Dw.getStringValue(riga, "organizz_telefono", True)
      Me.organizz_cellulare = Dw.getStringValue(riga, "organizz_cellulare", True)
      Me.organizz_email = Dw.getStringValue(riga, "organizz_email", True)
      Me.organizz_via = Dw.getStringValue(riga, "organizz_via", True)
      Me.organizz_comune = Dw.getStringValue(riga, "organizz_comune", True)
      Me.organizz_provincia = Dw.getStringValue(riga, "organizz_provincia", True)
      Me.organizz_tutore = Dw.getStringValue(riga, "organizz_tutore", True)
      Me.iscrizione_data = Dw.getDateTimeValue(riga, "iscrizione_data")
      Me.iscrizione_scadenza = Dw.getDateTimeValue(riga, "iscrizione_scadenza")
      Me.revoca_data = Dw.getDateTimeValue(riga, "revoca_data")
      Me.revoca_causa = Dw.getStringValue(riga, "revoca_causa", True)
      Me.privacy = Dw.getStringValue(riga, "privacy", True)
      Me.privacy_data = Dw.getDateTimeValue(riga, "privacy_data")
      Me.asl_appartenenza = Dw.getStringValue(riga, "asl_appartenenza", True)
      Me.asl_assistenza = Dw.getStringValue(riga, "asl_assistenza", True)
      Me.tipo_ricetta = Dw.getStringValue(riga, "tipo_ricetta", True)
      Me.fuori_regione = Dw.getStringValue(riga, "fuori_regione", True)
      Me.id_straniero = Dw.getStringValue(riga, "id_straniero", True)
      Me.id_ue = Dw.getStringValue(riga, "id_ue", True)
      Me.assicurazione_estero = Dw.getStringValue(riga, "assicurazione_estero", True)
      Me.tessera_europea = Dw.getStringValue(riga, "tessera_europea", True)
      Me.tessera_europea_scadenza = Dw.getDateTimeValue(riga, "tessera_europea_scadenza")
      Me.stato_ue = Dw.getStringValue(riga, "stato_ue", True)
      Me.esenzione_patologia = Dw.getStringValue(riga, "esenzione_patologia", True)
      Me.privato = Dw.getStringValue(riga, "privato", True)
      Me.parametro1 = Dw.getStringValue(riga, "parametro1", True)
      Me.parametro2 = Dw.getStringValue(riga, "parametro2", True)
      Me.parametro3 = Dw.getStringValue(riga, "parametro3", True)
      Me.parametro4 = Dw.getStringValue(riga, "parametro4", True)
      Me.parametro5 = Dw.getStringValue(riga, "parametro5", True)
      Me.consenso_rete = Dw.getStringValue(riga, "consenso_rete", True)
      Me.data_consenso_rete = Dw.getDateTimeValue(riga, "data_consenso_rete")
      Me.email = Dw.getStringValue(riga, "email", True)
      Me.cellulare = Dw.getStringValue(riga, "cellulare", True)
      Me.medico_curante = Dw.getStringValue(riga, "medico_curante", True)
      Me.ussl = Dw.getStringValue(riga, "ussl", True)
      Me.consenso_sole = Dw.getStringValue(riga, "consenso_sole", True)
      Me.numero_consenso_sole = Dw.getStringValue(riga, "numero_consenso_sole", True)
      Me.data_consenso_sole = Dw.getDateTimeValue(riga, "data_consenso_sole")
      Me.data_revoca_sole = Dw.getDateTimeValue(riga, "data_revoca_sole")
      Me.raccolto_consenso_sole = Dw.getStringValue(riga, "raccolto_consenso_sole", True)
      Me.livello_consenso_sole = Dw.getStringValue(riga, "livello_consenso_sole", True)
      Me.oscuramento_dati = Dw.getStringValue(riga, "oscuramento_dati", True)
      Me.inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
      Me.aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
      Me.inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
      Me.aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
      Me.consenso_gestione = Dw.getStringValue(riga, "consenso_gestione", True)
      Me.segnala_visita_diabete = Dw.getStringValue(riga, "segnala_visita_diabete", True)
      Me.data_consenso_gestione = Dw.getDateTimeValue(riga, "data_consenso_gestione")
      Me.ultima_visita_diabete = Dw.getDateTimeValue(riga, "ultima_visita_diabete")
      Me.prossima_visita_diabete = Dw.getDateTimeValue(riga, "prossima_visita_diabete")
      ' The numeric column becomes text here by implicit conversion.
      Me.periodo_visita_diabete = Dw.getIntegerValue(riga, "periodo_visita_diabete")
      Me.scheda_1 = Dw.getStringValue(riga, "scheda_1", True)
      Me.scheda_2 = Dw.getStringValue(riga, "scheda_2", True)
      Me.scheda_3 = Dw.getStringValue(riga, "scheda_3", True)
      Me.scheda_4 = Dw.getStringValue(riga, "scheda_4", True)
      Me.scheda_5 = Dw.getStringValue(riga, "scheda_5", True)
      Me.consenso_sperimentazioni = Dw.getStringValue(riga, "consenso_sperimentazioni", True)
      Me.data_consenso_sperimentazioni = Dw.getDateTimeValue(riga, "data_consenso_sperimentazioni")
      Me.consenso_tutore_rilasciante = Dw.getStringValue(riga, "consenso_tutore_rilasciante", True)
      Me.consenso_FSE = Dw.getStringValue(riga, "consenso_FSE", True)
      Me.data_consenso_FSE = Dw.getDateTimeValue(riga, "data_consenso_FSE")
      ' The stored text becomes a Boolean through StringToBool.
      Me.consenso_GDPR = StringToBool(Dw.getStringValue(riga, "consenso_GDPR", True))
      Me.data_consenso_GDPR = Dw.getDateTimeValue(riga, "data_consenso_GDPR")
      ' Reading has a write side effect: a new Record_PaS for id_assistito replaces the previous
      ' one and, when its row is missing ("NF"), is inserted at once. Other read results are left
      ' as they are.
      Me.recPas = New Record_PaS(Me.id_assistito)
      Me.recPas.ReadByGuid(Me.id_assistito, DB)
      If Me.recPas.rc = "NF" Then Me.recPas.Insert(DB, True)
      Me.SISS_data_ultimo_aggiornamento = Dw.getDateTimeValue(riga, "SISS_data_ultimo_aggiornamento")
      Me.diabete_fine_GI = Dw.getDateTimeValue(riga, "diabete_fine_GI")
      Me.diabete_fine_GI_motivo = Dw.getStringValue(riga, "diabete_fine_GI_motivo", True)
      Me.ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
      ' Decoding comes last, after every field has been filled from the raw row. In a local
      ' archive the row is already plain, so nothing is decoded.
      If DB.Archivio_Rete <> "" Then Me.decode() 'decodifica solo se Rete
      Me.rc = "OK"
    Else
      Me.rc = "KO"
    End If
    Return Me.rc
  End Function

  ''' <summary>
  ''' Generatore della stringa SQL per l'UPDATE (viene aggiornata solo la parte di campi che può essere aggiornata)
  ''' </summary>
  ''' <remarks>NOTE: il nome deve essere diverso da quello utilizzato in INSERT sia perché sotto questo dovrebbe essere aggiornata anche la parte di chiave, sia perché si può voler spostare
  ''' </remarks>
  Private Function getUpdateQuery(ByVal DB As SQL) As String

    ' Builds the same field set as an insert without identity and asks query_builder for an UPDATE
    ' with an empty second argument.
    Dim query As query_builder = setUpQuery(DB, False)
    Return query.updateQuery(Me.TableName, "")
  End Function

  ''' <summary>
  ''' Generatore della stringa SQL per l'INSERT
  ''' La versione con "setIdentityInsertON" è pensata per essere usata solo in fase di setup
  ''' Le date gestite dall'utente (scadenze, importo, note ecc) vengono inserite in tutti i casi
  ''' </summary>
  ''' <returns>Stringa contenente l'istruzione SQL formattata</returns>
  ''' <remarks>se setIdentityInsertON il campo "codice" viene scritto nella query</remarks>
  Private Function getInsertQuery(ByVal DB As SQL, Optional ByVal setIdentityInsertON As Boolean = False) As String
    ' setIdentityInsertON is used twice: setUpQuery adds codice to the fields, and insertQuery
    ' also receives the flag.
    Dim query As query_builder = setUpQuery(DB, setIdentityInsertON)
    Return query.insertQuery(Me.TableName, setIdentityInsertON)
  End Function

  Private Function getUpsertQuery(ByVal DB As SQL, Optional ByVal setIdentityInsertON As Boolean = False) As String
    ' UpdateNet calls this only with setIdentityInsertON False, so codice is never sent in an
    ' update.
    Dim query As query_builder = setUpQuery(DB, setIdentityInsertON)
    Return query.upsertQuery(Me.TableName, "", setIdentityInsertON)
  End Function

  ''' <summary>
  ''' Captures every saved column into qb.campi, keyed by column name, with values already formatted
  ''' as SQL literals. In a network archive the fields are coded first and decoded after the last
  ''' coded capture, so the literals carry coded text while the instance ends in plain text. A new
  ''' coded field must be added before the closing decode, or it would be saved uncoded.
  ''' </summary>
  Private Function setUpQuery(ByVal DB As SQL, Optional ByVal setIdentityInsertON As Boolean = False) As query_builder
    Dim qb As New query_builder

    If DB.Archivio_Rete <> "" Then
      Me.code()
    End If

    ' The rowguid column receives id_assistito; the rowguid property is stored only inside hasc.
    qb.campi.Add("rowguid", SQLGuid(Me.id_assistito))
    If setIdentityInsertON Then qb.campi.Add("codice", SQLInteger(Me.codice))
    qb.campi.Add("archivio", SQLString(Me.archivio, 0, True))
    qb.campi.Add("cognome", SQLString(Me.cognome, 0, True))
    qb.campi.Add("nome", SQLString(Me.nome, 0, True))
    qb.campi.Add("nascita_luogo", SQLString(Me.nascita_luogo, 0, True))
    qb.campi.Add("nascita_luogo_codice", SQLString(Me.nascita_luogo_codice, 0, True))
    qb.campi.Add("nascita_luogo_ISTAT", SQLString(Me.nascita_luogo_ISTAT, 0, True))
    qb.campi.Add("nascita_provincia", SQLString(Me.nascita_provincia, 0, True))
    qb.campi.Add("nascita_data", SQLDateTime(Me.nascita_data))
    qb.campi.Add("nazionalita", SQLString(Me.nazionalita, 0, True))
    qb.campi.Add("nazionalita_codice", SQLString(Me.nazionalita_codice, 0, True))
    qb.campi.Add("sesso", SQLString(Me.sesso, 0, True))
    qb.campi.Add("stato_civile", SQLString(Me.stato_civile, 0, True))
    qb.campi.Add("codice_fiscale", SQLString(Me.codice_fiscale, 0, True))
    qb.campi.Add("numero_libretto", SQLString(Me.numero_libretto, 0, True))
    qb.campi.Add("residenza_comune", SQLString(Me.residenza_comune, 0, True))
    qb.campi.Add("residenza_comune_codice", SQLString(Me.residenza_comune_codice, 0, True))
    qb.campi.Add("residenza_comune_ISTAT", SQLString(Me.residenza_comune_ISTAT, 0, True))
    qb.campi.Add("residenza_provincia", SQLString(Me.residenza_provincia, 0, True))
    qb.campi.Add("residenza_cap", SQLString(Me.residenza_cap, 0, True))
    qb.campi.Add("residenza_telefono", SQLString(Me.residenza_telefono, 0, True))
    qb.campi.Add("residenza_indirizzo", SQLString(Me.residenza_indirizzo, 0, True))
    qb.campi.Add("residenza_indirizzo_civico", SQLString(Me.residenza_indirizzo_civico, 0, True))
    qb.campi.Add("domicilio_comune", SQLString(Me.domicilio_comune, 0, True))
    qb.campi.Add("domicilio_comune_codice", SQLString(Me.domicilio_comune_codice, 0, True))
    qb.campi.Add("domicilio_comune_ISTAT", SQLString(Me.domicilio_comune_ISTAT, 0, True))
    qb.campi.Add("domicilio_provincia", SQLString(Me.domicilio_provincia, 0, True))
    qb.campi.Add("domicilio_cap", SQLString(Me.domicilio_cap, 0, True))
    qb.campi.Add("domicilio_telefono", SQLString(Me.domicilio_telefono, 0, True))
    qb.campi.Add("domicilio_indirizzo", SQLString(Me.domicilio_indirizzo, 0, True))
    qb.campi.Add("domicilio_indirizzo_civico", SQLString(Me.domicilio_indirizzo_civico, 0, True))
    qb.campi.Add("referente", SQLString(Me.referente, 0, True))
    qb.campi.Add("referente_telefono", SQLString(Me.referente_telefono, 0, True))
    qb.campi.Add("referente_cellulare", SQLString(Me.referente_cellulare, 0, True))
    qb.campi.Add("referente_email", SQLString(Me.referente_email, 0, True))
    qb.campi.Add("referente_via", SQLString(Me.referente_via, 0, True))
    qb.campi.Add("referente_comune", SQLString(Me.referente_comune, 0, True))
    qb.campi.Add("referente_provincia", SQLString(Me.referente_provincia, 0, True))
    qb.campi.Add("referente_tutore", SQLString(Me.referente_tutore, 0, True))
    qb.campi.Add("organizz", SQLString(Me.organizz, 0, True))
    qb.campi.Add("organizz_telefono ", SQLString(Me.organizz_telefono, 0, True))
    qb.campi.Add("organizz_cellulare", SQLString(Me.organizz_cellulare, 0, True))
    qb.campi.Add("organizz_email ", SQLString(Me.organizz_email, 0, True))
    qb.campi.Add("organizz_via ", SQLString(Me.organizz_via, 0, True))
    qb.campi.Add("organizz_comune ", SQLString(Me.organizz_comune, 0, True))
    qb.campi.Add("organizz_provincia", SQLString(Me.organizz_provincia, 0, True))
    qb.campi.Add("organizz_tutore ", SQLString(Me.organizz_tutore, 0, True))
    qb.campi.Add("iscrizione_data", SQLDateTime(Me.iscrizione_data))
    qb.campi.Add("iscrizione_scadenza", SQLDateTime(Me.iscrizione_scadenza))
    qb.campi.Add("revoca_data", SQLDateTime(Me.revoca_data))
    qb.campi.Add("revoca_causa", SQLString(Me.revoca_causa, 0, True))
    qb.campi.Add("privacy", SQLString(Me.privacy, 0, True))
    qb.campi.Add("privacy_data", SQLDateTime(Me.privacy_data))
    qb.campi.Add("asl_appartenenza", SQLString(Me.asl_appartenenza, 0, True))
    qb.campi.Add("asl_assistenza", SQLString(Me.asl_assistenza, 0, True))
    qb.campi.Add("parametro1", SQLString(Me.parametro1, 0, True))
    qb.campi.Add("parametro2", SQLString(Me.parametro2, 0, True))
    qb.campi.Add("parametro3", SQLString(Me.parametro3, 0, True))
    qb.campi.Add("parametro4", SQLString(Me.parametro4, 0, True))
    qb.campi.Add("parametro5", SQLString(Me.parametro5, 0, True))
    qb.campi.Add("tipo_ricetta", SQLString(Me.tipo_ricetta, 0, True))
    qb.campi.Add("fuori_regione", SQLString(Me.fuori_regione, 0, True))
    qb.campi.Add("id_straniero", SQLString(Me.id_straniero, 0, True))
    qb.campi.Add("id_ue", SQLString(Me.id_ue, 0, True))
    qb.campi.Add("assicurazione_estero", SQLString(Me.assicurazione_estero, 0, True))
    qb.campi.Add("tessera_europea", SQLString(Me.tessera_europea, 0, True))
    ' This date alone goes through SQLDate rather than SQLDateTime.
    qb.campi.Add("tessera_europea_scadenza", SQLDate(Me.tessera_europea_scadenza))
    qb.campi.Add("stato_ue", SQLString(Me.stato_ue, 0, True))
    qb.campi.Add("esenzione_patologia", SQLString(Me.esenzione_patologia, 0, True))
    qb.campi.Add("privato", SQLString(Me.privato, 0, True))
    ' hasc is written as held, because code does not include it and it is already a coded value.
    qb.campi.Add("hasc", SQLString(Me.hasc, 0, True))
    qb.campi.Add("cellulare", SQLString(Me.cellulare, 0, True))
    qb.campi.Add("email", SQLString(Me.email, 0, True))
    qb.campi.Add("medico_curante", SQLString(Me.medico_curante, 0, True))
    qb.campi.Add("ussl", SQLString(Me.ussl, 0, True))
    qb.campi.Add("numero_consenso_sole", SQLString(Me.numero_consenso_sole, 0, True))
    qb.campi.Add("consenso_rete", SQLString(Me.consenso_rete, 0, True))
    qb.campi.Add("data_consenso_rete", SQLDateTime(Me.data_consenso_rete))
    qb.campi.Add("consenso_sole", SQLString(Me.consenso_sole, 0, True))
    qb.campi.Add("data_consenso_sole", SQLDateTime(Me.data_consenso_sole))
    qb.campi.Add("data_revoca_sole", SQLDateTime(Me.data_revoca_sole))
    qb.campi.Add("raccolto_consenso_sole", SQLString(Me.raccolto_consenso_sole, 0, True))
    qb.campi.Add("livello_consenso_sole", SQLString(Me.livello_consenso_sole, 0, True))
    qb.campi.Add("oscuramento_dati", SQLString(Me.oscuramento_dati, 0, True))
    qb.campi.Add("consenso_gestione", SQLString(Me.consenso_gestione, 0, True))
    qb.campi.Add("segnala_visita_diabete", SQLString(Me.segnala_visita_diabete, 0, True))
    qb.campi.Add("data_consenso_gestione", SQLDateTime(Me.data_consenso_gestione))
    qb.campi.Add("ultima_visita_diabete", SQLDateTime(Me.ultima_visita_diabete))
    qb.campi.Add("prossima_visita_diabete", SQLDateTime(Me.prossima_visita_diabete))
    qb.campi.Add("periodo_visita_diabete", SQLInteger(Me.periodo_visita_diabete))
    qb.campi.Add("scheda_1", SQLString(Me.scheda_1, 0, True))
    qb.campi.Add("scheda_2", SQLString(Me.scheda_2, 0, True))
    qb.campi.Add("scheda_3", SQLString(Me.scheda_3, 0, True))
    qb.campi.Add("scheda_4", SQLString(Me.scheda_4, 0, True))
    qb.campi.Add("scheda_5", SQLString(Me.scheda_5, 0, True))
    qb.campi.Add("inserimento_data", SQLDateTime(Me.inserimento_data))
    qb.campi.Add("inserimento_medico", SQLString(Me.inserimento_medico, 0, True))
    qb.campi.Add("aggiornamento_data", SQLDateTime(Me.aggiornamento_data))
    qb.campi.Add("aggiornamento_medico", SQLString(Me.aggiornamento_medico, 0, True))
    qb.campi.Add("token_postazione", "''") 'non viene più usato
    qb.campi.Add("SISS_data_ultimo_aggiornamento", SQLDateTime(Me.SISS_data_ultimo_aggiornamento))
    qb.campi.Add("diabete_fine_GI", SQLDateTime(Me.diabete_fine_GI))
    qb.campi.Add("diabete_fine_GI_motivo", SQLString(Me.diabete_fine_GI_motivo, 0, True))
    qb.campi.Add("consenso_sperimentazioni", SQLString(Me.consenso_sperimentazioni, 0, True))
    qb.campi.Add("data_consenso_sperimentazioni", SQLDateTime(Me.data_consenso_sperimentazioni))
    qb.campi.Add("consenso_tutore_rilasciante", SQLString(Me.consenso_tutore_rilasciante, 0, True))
    qb.campi.Add("consenso_FSE", SQLString(Me.consenso_FSE, 0, True))
    qb.campi.Add("data_consenso_FSE", SQLDateTime(Me.data_consenso_FSE))
    qb.campi.Add("consenso_GDPR", SQLString(BoolToString(Me.consenso_GDPR), 0, True))
    qb.campi.Add("data_consenso_GDPR", SQLDateTime(Me.data_consenso_GDPR))
    ' Only in a network archive is the instance decoded back and the sync column stamped with Now;
    ' local archives never write ultima_sincronizzazione.
    If DB.Archivio_Rete <> "" Then
      Me.decode() 'ricodifica solo se Rete
      qb.campi.Add("ultima_sincronizzazione", SQLDateTime(Now))
    End If
    Return qb
  End Function


  ''' <summary>
  ''' Ricerca per chiave ed eventualmente carica
  ''' </summary>
  Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
    ' Whatever the parameter name says, the value is matched against the rowguid column, which
    ' holds id_assistito; passing the rowguid property looks up a different key.
    Me.rc = Me.Read(_rowguid, DB)
    Return Me.rc
  End Function

  ''' <summary>
  ''' Ricerca in sequenza con vari parametri
  ''' </summary>
  Public Function Search(ByVal CF_paziente As String, ByVal cognome As String, ByVal nome As String, ByVal data_nascita As String, ByVal libretto As String, ByRef DB As SQL) As String
    ' Tries three lookups in order and stops at the first that finds a row: codice_fiscale, then
    ' numero_libretto, then nome with cognome and birth date. For example, a tax code with no
    ' match but a matching libretto loads the libretto row. When several rows match, the first in
    ' rowguid order is loaded. A failed query returns its rc at once without trying the next
    ' criterion.
    Dim Dw As myDataView = Nothing
    Dim mySql As String
    ' codice_fiscale and numero_libretto are stored coded in a network archive, so the search
    ' values are coded the same way before the comparison; nome and cognome are stored plain and
    ' are used as given.
    If DB.Archivio_Rete <> "" Then
      CF_paziente = mySec.code(CF_paziente, False)
      libretto = mySec.code(libretto, False)
    End If

    mySql = ""

    'se trovo CF_paziente, ricerco, carico e mi fermo
    If (CF_paziente & "").Trim <> "" Then
      ' SQLString turns the value into a single literal, and the ORDER BY makes the choice among
      ' several matches repeatable.
      mySql = "SELECT * FROM seltaren_pazienti WHERE codice_fiscale = " & SQLString(CF_paziente, 0, True) & " order by rowguid"
      Me.rc = DB.getView(Dw, mySql, Me.TableName)
      If Me.rc <> "OK" Then Return Me.rc
      If Dw.Count >= 1 Then
        Me.rc = Me.Load_Record(Dw, DB, 0)
        Return Me.rc
      End If
    End If

    'se trovo libretto, ricerco, carico e mi fermo
    If (libretto & "").Trim <> "" Then
      mySql = "SELECT * FROM seltaren_pazienti WHERE numero_libretto = " & SQLString(libretto, 0, True) & " order by rowguid"
      Me.rc = DB.getView(Dw, mySql, Me.TableName)
      If Me.rc <> "OK" Then Return Me.rc
      If Dw.Count >= 1 Then
        Me.rc = Me.Load_Record(Dw, DB, 0)
        Return Me.rc
      End If
    End If

    'se nome, cognome, nascita sono valorizzati e data_nascita è <> 01/01/1800, ricerco, carico e mi fermo
    If (nome & "").Trim <> "" And (cognome & "").Trim <> "" And (IsDate(data_nascita) AndAlso CDate(data_nascita) <> CDate("1/1/1800")) Then
      mySql = "SELECT * FROM seltaren_pazienti WHERE nome = " & SQLString(nome, 0, True) & " AND cognome = " & SQLString(cognome, 0, True) & " AND nascita_data = " & SQLDate(CDate(data_nascita)) & " order by rowguid"
      Me.rc = DB.getView(Dw, mySql, Me.TableName)
      If Me.rc <> "OK" Then Return Me.rc
      If Me.rc = "OK" AndAlso Dw.Count >= 1 Then
        Me.rc = Me.Load_Record(Dw, DB, 0)
        Return Me.rc
      End If
    End If
    ' With no match only rowguid is reset to Guid.Empty; every other field keeps its previous
    ' value.
    Me.rowguid = Guid.Empty
    Me.rc = "NF"
    Return Me.rc
  End Function

  ''' <summary>
  ''' Ricerca per chiave ed eventualmente carica
  ''' ATTENZIONE: I CAMPI DI RICERCA VENGONO STRINGIFICATI (altrimenti si perdono gli zeri a sinistra eventuali o altri caratteri che non compaiono se non in determinati formati)
  ''' </summary>
  ''' <param name="codiceAssistito">ID da ricercare</param>
  ''' <param name="DB">Riferimento al database</param>
  ''' <returns>OK, ERR, NF</returns>
  Public Function Read(ByVal codiceAssistito As Guid, ByRef DB As SQL) As String
    Dim Dw As myDataView = Nothing
    Dim mySql As String
    ' The Guid is sent upper-case and in braces, and it is matched against the rowguid column,
    ' which holds id_assistito.
    mySql = "SELECT * FROM seltaren_pazienti WHERE rowguid = '{" & codiceAssistito.ToString.ToUpper & "}'"
    Me.rc = DB.getView(Dw, mySql, Me.TableName)
    If Me.rc <> "OK" Then
      Return Me.rc
    Else
      If Dw.Count > 0 Then
        Me.rc = Me.Load_Record(Dw, DB, 0)
        Return Me.rc
      Else
        Me.rc = "NF"
        Return Me.rc
      End If
    End If
  End Function

  Public Function ReadByHasc(ByVal codiceAssistito As String, ByRef DB As SQL) As String
    Dim Dw As myDataView = Nothing
    Dim mySql As String
    ' Single quotes in the value are doubled, so it stays a single literal.
    mySql = "SELECT * FROM seltaren_pazienti WHERE hasc = '" & Replace(codiceAssistito, "'", "''") & "'"
    Me.rc = DB.getView(Dw, mySql, Me.TableName)
    If Me.rc <> "OK" Then
      Return Me.rc
    Else
      If Dw.Count > 0 Then
        Me.rc = Me.Load_Record(Dw, DB, 0)
        Return Me.rc
      Else
        Me.rc = "NF"
        Return Me.rc
      End If
    End If
  End Function

  Public Function ReadByCodiceSubRecord(ByVal codice_record As Guid, ByRef DB As SQL) As String
    ' Turns a rowguid value, the key that related tables store, into its hasc form with
    ' Security.encode_string, using the same True flag as for hasc, and then finds the patient by
    ' that column.
    Dim hasc As String = Security.encode_string(codice_record.ToString, True)
    Return Me.ReadByHasc(hasc, DB)
  End Function

  ''' <summary>
  ''' Cancellazione del record sul DB e inserimento nella tabella delle cancellazioni
  ''' L'inserimento del record nella tabella di rimessaggio non comporta alcuna variazione
  ''' </summary>
  Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
    ' Interface entry point; it deletes with logging enabled.
    Return Me.Delete(DB, tipo_canc, True)
  End Function

  ''' <summary>
  ''' Cancellazione dalla tabella principale e inserimento nella tabella di rimessaggio
  ''' L'inserimento del record nella tabella di rimessaggio non comporta alcuna variazione
  ''' </summary>
  ''' <param name="DB">Connessione al database</param>
  Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
    ' The deletion is credited to the current user and time, and the same values go into the log
    ' and into seltaren_cancellazioni.
    Me.aggiornamento_data = Now
    Me.aggiornamento_medico = DB.CodiceFiscaleUtente

    Dim mySql As String
    ' Deletes by id_assistito, while the log line identifies the record by the rowguid property.
    mySql = "DELETE FROM seltaren_pazienti  WHERE rowguid = '{" & Me.id_assistito.ToString & "}'"
    Me.rc = DB.ExecCommand(mySql)
    log_line.scrivi_log(Me.aggiornamento_data, Me.TableName, Me.rowguid, mySql, Me.rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
    ' If the delete fails, nothing is written to seltaren_cancellazioni and the Record_PaS row
    ' stays.
    If Me.rc <> "OK" Then Return Me.rc

    ' Records the removal with the table name, the deleted id_assistito, the time, the user and
    ' tipo_canc. The rc returned is the result of this insert; the outcome of recPas.Delete below
    ' is not checked.
    mySql = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES (" & SQLString(Me.TableName, 0, True) & "," & SQLGuid(Me.id_assistito) & "," & SQLDateTime(Me.aggiornamento_data) & "," & SQLString(Me.aggiornamento_medico, 0, True) & "," & SQLString(tipo_canc, 0, True) & ")"
    Me.rc = DB.ExecCommand(mySql)

    Me.recPas.Delete(DB, tipo_canc)
    ' Raised once both deletions have been attempted, whatever the result of the cancellation
    ' insert.
    RaiseEvent ActionPazienteElimina()
    Return Me.rc
  End Function

  ''' <summary>
  ''' The full list and the three dictionaries are dropped, so the next read of any of them
  ''' reloads. The match is on rowguid, not id_assistito.
  ''' </summary>
  Private Sub eventsPool_esenzioniAggiornateEvn(ByVal codicePaziente As Guid) Handles eventsPool.esenzioniPazienteAggiornateEvn
    ' Only this instance's caches are cleared; each instance subscribes on its own, so every
    ' loaded copy of the same patient handles the event separately.
    If codicePaziente = Me.rowguid Then
      Me._esenzioni = Nothing
      Me._esenzioni_applicabili = Nothing
      Me._esenzioni_scadute = Nothing
      Me._esenzioni_non_valide = Nothing
    End If
  End Sub

  Public Function clone() As Object Implements INetRecord.clone, ICloneable.Clone
    ' MemberwiseClone is shallow: the copy shares tags, recPas, mySec, myDB and the cached
    ' exemption list and dictionaries with the original, so a change made through one shows in the
    ' other.
    Return Me.MemberwiseClone
  End Function

#End Region

#Region "Storicizzazione PAS"

  ''' <summary>
  ''' Built fresh on each read. massima and minima map to themselves, primo maps to frequenza, and
  ''' secondo to sesto take parametro1 to parametro5, which are plain text after Load_Record.
  ''' </summary>
  <XmlIgnore()> ReadOnly Property nomiParametriMonitoraggio As Dictionary(Of String, String)
    Get
      Dim new_diz As New Dictionary(Of String, String)
      new_diz.Add("massima", "massima")
      new_diz.Add("minima", "minima")
      new_diz.Add("primo", "frequenza")
      new_diz.Add("secondo", Me.parametro1)
      new_diz.Add("terzo", Me.parametro2)
      new_diz.Add("quarto", Me.parametro3)
      new_diz.Add("quinto", Me.parametro4)
      new_diz.Add("sesto", Me.parametro5)

      Return new_diz
    End Get
  End Property

  ''' <summary>
  ''' Fisso il recPas del Record_Assistito_Anagrafica
  ''' </summary>
  <XmlIgnore()> Public recPas As Record_PaS

#End Region

  Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
    ' Interface form: logged, no identity insert, and a reload after success.
    Return Me.InsertNet(DB, True, False)
  End Function

  Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
    ' Interface form: runs the statement rather than returning the script, with logging.
    Return Me.UpdateNet(DB, False, True)
  End Function

  Public Shared Function EliminaPaziente(ByVal guid_paziente As Guid, ByRef DB_pazienti As SQL, ByVal deletion_type As String, Optional ByVal delete_file_allegati As Boolean = False) As String
    ' guid_paziente is matched through ReadByGuid, so it must be an id_assistito value. A patient
    ' that is not found returns its rc, such as "NF", and nothing is deleted.
    Dim paziente As New Record_Assistito_Anagrafica
    paziente.ReadByGuid(guid_paziente, DB_pazienti)
    If paziente.rc <> "OK" Then Return paziente.rc
    Return EliminaPaziente(paziente, DB_pazienti, deletion_type, delete_file_allegati)
  End Function

  ''' <summary>
  ''' Deletes related rows table by table and then the patient, returning at the first result other
  ''' than "OK"; tables already processed stay deleted. Every child table is keyed by
  ''' paziente.rowguid except seltaren_pas, which uses id_assistito. Attachments come last among the
  ''' children and are the only table that receives delete_file_allegati.
  ''' </summary>
  Public Shared Function EliminaPaziente(ByVal paziente As Record_Assistito_Anagrafica, ByRef DB_pazienti As SQL, ByVal deletion_type As String, Optional ByVal delete_file_allegati As Boolean = False) As String
    Dim esito As String = Elimina_Tabella(Of Record_Allergie)(paziente.rowguid, "seltaren_allergie", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Anamnesi)(paziente.rowguid, "seltaren_anamnesi", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Categorie_Statistiche)(paziente.rowguid, "seltaren_categorie_statistiche", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Certificati)(paziente.rowguid, "seltaren_certificati", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Coda_Stampa)(paziente.rowguid, "seltaren_coda_stampa", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Consenso_Progetti)(paziente.rowguid, "seltaren_consenso_progetti", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Diario)(paziente.rowguid, "seltaren_diario", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Diabete)(paziente.rowguid, "seltaren_diabete", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Esami)(paziente.rowguid, "seltaren_esami", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Esami_Esiti)(paziente.rowguid, "seltaren_esami_esiti", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Esami_Temp)(paziente.rowguid, "seltaren_esami_temp", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Esami_Temp_Config_ALT)(paziente.rowguid, "seltaren_esami_temp_config_alt", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Esami_Temp_Config_LAB)(paziente.rowguid, "seltaren_esami_temp_config_lab", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Esenzione)(paziente.rowguid, "seltaren_esenzioni", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Famiglia)(paziente.rowguid, "seltaren_famiglia", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Geriatrica)(paziente.rowguid, "seltaren_geriatrica", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Immunizzazione)(paziente.rowguid, "seltaren_immunizzazioni", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Interventi)(paziente.rowguid, "seltaren_interventi", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Malattia)(paziente.rowguid, "seltaren_malattia", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Monitoraggio)(paziente.rowguid, "seltaren_monitoraggio", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Nota_Cuf)(paziente.rowguid, "seltaren_note_cuf", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    ' Record_PaS rows are keyed by id_assistito, the same value recPas is created with.
    esito = Elimina_Tabella(Of Record_PaS)(paziente.id_assistito, "seltaren_pas", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_PDTA_Documenti)(paziente.rowguid, "seltaren_pdta_documenti", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Piano_Terapeutico)(paziente.rowguid, "seltaren_piano_terapeutico", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Prestazione_Extra)(paziente.rowguid, "seltaren_prestazioni_extra", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Problemi)(paziente.rowguid, "seltaren_problemi", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Promemoria)(paziente.rowguid, "seltaren_promemoria", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Ricette)(paziente.rowguid, "seltaren_ricette", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Terapia)(paziente.rowguid, "seltaren_ricette_temp", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Ricoveri)(paziente.rowguid, "seltaren_ricoveri", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Ricoveri_Drg)(paziente.rowguid, "seltaren_ricoveri_drg", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Ricoveri_Icd)(paziente.rowguid, "seltaren_ricoveri_icd", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Rischi)(paziente.rowguid, "seltaren_rischi", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Settings)(paziente.rowguid, "seltaren_settings", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Terapia_Continuativa)(paziente.rowguid, "seltaren_terapia_continuativa", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Terapie)(paziente.rowguid, "seltaren_terapie", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    esito = Elimina_Tabella(Of Record_Visite)(paziente.rowguid, "seltaren_visite", DB_pazienti, deletion_type, False)
    If esito <> "OK" Then Return esito
    ' Attached files can be removed only here, and only when delete_file_allegati is True.
    esito = Elimina_Tabella(Of Record_Allegati)(paziente.rowguid, "seltaren_allegati", DB_pazienti, deletion_type, delete_file_allegati)
    If esito <> "OK" Then Return esito
    ' The patient row is deleted with tipo "EXP" whatever deletion_type was passed, and with
    ' logging, as in Delete.
    esito = paziente.Delete(DB_pazienti, "EXP")
    Return esito
  End Function

  ''' <summary>
  ''' Creates an empty T through its public parameterless constructor, so T must have one and must
  ''' implement INetRecord, or the cast fails. Reads all rows of the table for the patient and
  ''' deletes each one with the method that fits its type. An empty result returns the "OK" from
  ''' getView without deleting anything.
  ''' </summary>
  Private Shared Function Elimina_Tabella(Of T)(ByVal codice As Guid, ByVal TableName As String, ByRef DB As SQL, ByVal deletion_type As String, Optional ByVal deleteFileAllegati As Boolean = False) As String
    Dim esito As String
    Dim mySql As String
    Dim Dw As New myDataView
    Dim record As INetRecord = CType(GetType(T).GetConstructor(New Type() {}).Invoke(New Object() {}), INetRecord)
    ' These types keep the patient key in their rowguid column and all others in codice; the
    ' column queried depends only on the type of T.
    If TypeOf record Is Record_Esami_Temp_Config_LAB Or TypeOf record Is Record_Esami_Temp_Config_ALT Or TypeOf record Is Record_Esami_Temp_Config_LAB Or TypeOf record Is Record_PaS Or TypeOf record Is Record_Consenso_Progetti Then
      mySql = "SELECT * FROM " & TableName & " WHERE rowguid = " & SQLGuid(codice)
    Else
      mySql = "SELECT * FROM " & TableName & " WHERE codice = " & SQLGuid(codice)
    End If
    ' A failed query skips the loop, and its result is returned as the outcome for this table.
    esito = DB.getView(Dw, mySql, TableName)
    If esito = "OK" Then
      For riga As Integer = 0 To Dw.Count - 1
        ' The same record instance is reused: each Load_Record overwrites the previous row's
        ' values before that row is deleted.
        record.Load_Record(Dw, DB, riga)
        If record.rc = "OK" Then
          If TypeOf record Is Record_Ricette Then
            esito = CType(record, Record_Ricette).DeletePrescrizione(DB, deletion_type, True)
          ElseIf TypeOf record Is Record_Esami Then
            esito = CType(record, Record_Esami).DeletePrescrizione(DB, deletion_type, True)
          ElseIf TypeOf record Is Record_Allegati Then
            esito = CType(record, Record_Allegati).Delete(DB, deletion_type, True, deleteFileAllegati)
          Else
            ' Records without a dedicated delete method are removed through the DB passed in.
            ' Ricette and Esami go through DeletePrescrizione, and Allegati
            ' pass the flag that decides whether the attached files are removed too.
            esito = record.Delete(DB, deletion_type)
          End If
          ' Stops at the first failed delete, leaving the remaining rows of this table in place.
          If esito <> "OK" Then Return esito
        Else
          Return esito
        End If
      Next
    End If
    ' When every row was deleted this is the last delete's result, or the getView result when
    ' there were no rows.
    Return esito
  End Function
End Class

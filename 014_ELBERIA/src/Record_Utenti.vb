' Maps one user of the seltaren_utenti table to an object and back: the login fields, a one-letter
' state code, role flags and fifty access-level strings named abi0 to abi49. Load_Record copies a
' data view row into the properties and may repair the stored row before returning.
' setUpQueryValues turns the properties into column values for the insert and upsert queries. When
' DB.Archivio_Rete is set, code and decode wrap both paths, so the stored values are encoded and
' the object keeps plain text. LivelloAbilitazione turns an area's stored text into a comparable
' level. A parallel offline path reads and writes the first table of a DataSet shaped by Schema,
' and most methods also leave their status string in rc.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

''' <summary>
''' One row of seltaren_utenti: login data, state, role flags and the per-area access levels abi0 to
''' abi49. It is read and written against the database or an offline DataSet.
''' </summary>
<Serializable()> _
Public Class Record_Utenti
    Inherits SerializableData
    Implements INetRecord

    ''' <summary>
    ''' Identity of the row. ReadByGuid and Delete match on it, both constructors assign a fresh
    ''' random Guid, and Load_Record can replace it when it equals SQL.vguid(utente).
    ''' </summary>
    Public Property rowguid As Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' Both constructors set "locale", and is_admin is true only while this is exactly "locale".
    ''' </summary>
    Public Property tipo As String
    Public Property utente As String
    ''' <summary>
    ''' Load_Record replaces an empty value here with
    ''' Security.Passwords.Hash_case_insensitive_password of the value and password_salt, then
    ''' writes the row back.
    ''' </summary>
    Public Property password As String
    ''' <summary>
    ''' Both constructors fill this with a new 64-character salt. Load_Record makes a new one, and
    ''' rehashes password, when the stored row has none.
    ''' </summary>
    Public Property password_salt As String
    Public Property nome As String
    Public Property cognome As String
    Public Property codice_fiscale As String
    ''' <summary>
    ''' Defaults to 01/01/1800, which has day and month both 01 and so parses to the same date under
    ''' either day/month order.
    ''' </summary>
    Public Property data_rilascio_password As Date
    ''' <summary>
    ''' Stores the one-letter state code behind stato_utente. It is hidden from the editor but still
    ''' XML-serialized. Any letter the getter does not list, including "S", "" and the "T" removed
    ''' by DeleteTemporaryUsers, reads as abilitato.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Property abilitato As String
    <XmlIgnore()> _
    Public Property stato_utente As enStatoUtente
        Get
            ' Reads the letter: N disabilitato, R in_attesa_di_abilitazione, F password_iniziale,
            ' C cancellato, D disattivato, and every other value, Nothing included, abilitato.
            Select Case abilitato
                Case "N"
                    Return enStatoUtente.disabilitato
                Case "R"
                    Return enStatoUtente.in_attesa_di_abilitazione
                Case "F"
                    Return enStatoUtente.password_iniziale
                Case "C"
                    Return enStatoUtente.cancellato
                Case "D"
                    Return enStatoUtente.disattivato
                Case Else
                    Return enStatoUtente.abilitato
            End Select
        End Get
        Set(value As enStatoUtente)
            ' Writes the letter back. Because every unlisted value becomes "S", reading and then
            ' setting a row stored as "T" turns it into "S".
            Select Case value
                Case enStatoUtente.disabilitato
                    abilitato = "N"
                Case enStatoUtente.in_attesa_di_abilitazione
                    abilitato = "R"
                Case enStatoUtente.password_iniziale
                    abilitato = "F"
                Case enStatoUtente.cancellato
                    abilitato = "C"
                Case enStatoUtente.disattivato
                    abilitato = "D"
                Case Else
                    abilitato = "S"
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Both constructors set this to "N". It is read and written as stored, with no further logic
    ''' in this class.
    ''' </summary>
    Public Property replica As String
    ''' <summary>
    ''' "S" combined with tipo "locale" makes is_admin true, and Load_Record then grants full
    ''' access. Both constructors set "S".
    ''' </summary>
    Public Property utente_master As String
    ''' <summary>
    ''' medico, segretaria, sostituto and guardia_medica are the four role flags. The tipoUtente
    ''' getter tests them for "S", and its setter rewrites all four together.
    ''' </summary>
    Public Property medico As String
    Public Property segretaria As String
    Public Property sostituto As String
    Public Property guardia_medica As String
    ''' <summary>
    ''' Encoded by code and decoded by decode, together with the name fields and the abi values.
    ''' </summary>
    Public Property email As String

    ''' <summary>
    ''' ReadByNomeUtente orders matches by this column in descending order, so Read picks the most
    ''' recent access first.
    ''' </summary>
    Public Property ultimo_accesso As Date
    Public Property codice_regionale As String

    ''' <summary>
    ''' Access level per area as plain text: "nessun accesso", "lettura", "modifica", "completo" or
    ''' "con consenso". LivelloAbilitazione reads abi0 to abi34 only, while every abi value is
    ''' stored, encoded and copied.
    ''' </summary>
    Public Property abi0 As String
    Public Property abi1 As String
    Public Property abi2 As String
    Public Property abi3 As String
    Public Property abi4 As String
    Public Property abi5 As String
    Public Property abi6 As String
    Public Property abi7 As String
    Public Property abi8 As String
    Public Property abi9 As String
    Public Property abi10 As String
    Public Property abi11 As String
    Public Property abi12 As String
    Public Property abi13 As String
    Public Property abi14 As String
    Public Property abi15 As String
    Public Property abi16 As String
    Public Property abi17 As String
    Public Property abi18 As String
    Public Property abi19 As String
    Public Property abi20 As String
    Public Property abi21 As String
    Public Property abi22 As String
    Public Property abi23 As String
    Public Property abi24 As String
    Public Property abi25 As String
    Public Property abi26 As String
    Public Property abi27 As String
    Public Property abi28 As String
    Public Property abi29 As String
    Public Property abi30 As String
    Public Property abi31 As String
    Public Property abi32 As String
    Public Property abi33 As String
    Public Property abi34 As String
    Public Property abi35 As String
    Public Property abi36 As String
    Public Property abi37 As String
    Public Property abi38 As String
    Public Property abi39 As String
    Public Property abi40 As String
    Public Property abi41 As String
    Public Property abi42 As String
    Public Property abi43 As String
    Public Property abi44 As String
    Public Property abi45 As String
    Public Property abi46 As String
    Public Property abi47 As String
    Public Property abi48 As String
    Public Property abi49 As String

    ''' <summary>
    ''' Audit stamps shared with INetRecord. Update sets the aggiornamento pair, and Delete stamps
    ''' the same pair into the tombstone row.
    ''' </summary>
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    ''' <summary>
    ''' Written to the database only in the network-archive case, where setUpQueryValues sends Now
    ''' instead of this value.
    ''' </summary>
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione

    ''' <summary>
    ''' The encoder used by code, decode and ReadByDatiUtente. Only the parameterless constructor
    ''' creates it.
    ''' </summary>
    Private mySec As Security
    Public Const TableName As String = "seltaren_utenti"
    ''' <summary>
    ''' Exposes the table name through INetRecord while keeping it off the public surface of the
    ''' class.
    ''' </summary>
    Private ReadOnly Property myTableName As String = TableName Implements INetRecord.TableName

    ''' <summary>
    ''' Last status string: "OK", "NF" when no row is found, or whatever DB.ExecCommand or
    ''' DB.getView returned. Many methods both set it and return it.
    ''' </summary>
    <XmlIgnore()> _
    Public Property rc As String Implements INetRecord.rc

    ''' <summary>
    ''' Shared list of the column names utente and codice_fiscale. It is excluded from XML and is
    ''' not read by any code shown here.
    ''' </summary>
    <XmlIgnore()> _
    Public Shared uniqueFieldsSet As New List(Of String)(New String() {"utente", "codice_fiscale"})

    ''' <summary>
    ''' Shallow copy. The clone shares the mySec instance, and Load_Record relies on this kind of
    ''' copy to keep the old rowguid for its Delete call.
    ''' </summary>
    Function clone() As Object Implements INetRecord.clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Replaces nome, cognome, codice_fiscale, email and all fifty abi values with mySec.code of
    ''' themselves, in place. utente, password and the flags stay unchanged. setUpQueryValues calls
    ''' it before reading the fields and decode afterwards. Calling it twice without decode would
    ''' encode the values twice.
    ''' </summary>
    Sub code() Implements INetRecord.code

        nome = mySec.code(nome, False)
        cognome = mySec.code(cognome, False)
        codice_fiscale = mySec.code(codice_fiscale, False)
        email = mySec.code(email, False)

        abi0 = mySec.code(abi0, False)
        abi1 = mySec.code(abi1, False)
        abi2 = mySec.code(abi2, False)
        abi3 = mySec.code(abi3, False)
        abi4 = mySec.code(abi4, False)
        abi5 = mySec.code(abi5, False)
        abi6 = mySec.code(abi6, False)
        abi7 = mySec.code(abi7, False)
        abi8 = mySec.code(abi8, False)
        abi9 = mySec.code(abi9, False)

        abi10 = mySec.code(abi10, False)
        abi11 = mySec.code(abi11, False)
        abi12 = mySec.code(abi12, False)
        abi13 = mySec.code(abi13, False)
        abi14 = mySec.code(abi14, False)
        abi15 = mySec.code(abi15, False)
        abi16 = mySec.code(abi16, False)
        abi17 = mySec.code(abi17, False)
        abi18 = mySec.code(abi18, False)
        abi19 = mySec.code(abi19, False)

        abi20 = mySec.code(abi20, False)
        abi21 = mySec.code(abi21, False)
        abi22 = mySec.code(abi22, False)
        abi23 = mySec.code(abi23, False)
        abi24 = mySec.code(abi24, False)
        abi25 = mySec.code(abi25, False)
        abi26 = mySec.code(abi26, False)
        abi27 = mySec.code(abi27, False)
        abi28 = mySec.code(abi28, False)
        abi29 = mySec.code(abi29, False)

        abi30 = mySec.code(abi30, False)
        abi31 = mySec.code(abi31, False)
        abi32 = mySec.code(abi32, False)
        abi33 = mySec.code(abi33, False)
        abi34 = mySec.code(abi34, False)
        abi35 = mySec.code(abi35, False)
        abi36 = mySec.code(abi36, False)
        abi37 = mySec.code(abi37, False)
        abi38 = mySec.code(abi38, False)
        abi39 = mySec.code(abi39, False)

        abi40 = mySec.code(abi40, False)
        abi41 = mySec.code(abi41, False)
        abi42 = mySec.code(abi42, False)
        abi43 = mySec.code(abi43, False)
        abi44 = mySec.code(abi44, False)
        abi45 = mySec.code(abi45, False)
        abi46 = mySec.code(abi46, False)
        abi47 = mySec.code(abi47, False)
        abi48 = mySec.code(abi48, False)
        abi49 = mySec.code(abi49, False)

    End Sub

    ''' <summary>
    ''' Runs mySec.decode in place on the personal fields and every abi value.
    ''' </summary>
    Sub decode() Implements INetRecord.decode

        ' Must touch exactly the same fields as code. Load_Record calls it after reading a
        ' network-archive row, and setUpQueryValues calls it to restore the plain values after
        ' building a query.
        nome = mySec.decode(nome, False)
        cognome = mySec.decode(cognome, False)
        codice_fiscale = mySec.decode(codice_fiscale, False)
        email = mySec.decode(email, False)

        abi0 = mySec.decode(abi0, False)
        abi1 = mySec.decode(abi1, False)
        abi2 = mySec.decode(abi2, False)
        abi3 = mySec.decode(abi3, False)
        abi4 = mySec.decode(abi4, False)
        abi5 = mySec.decode(abi5, False)
        abi6 = mySec.decode(abi6, False)
        abi7 = mySec.decode(abi7, False)
        abi8 = mySec.decode(abi8, False)
        abi9 = mySec.decode(abi9, False)

        abi10 = mySec.decode(abi10, False)
        abi11 = mySec.decode(abi11, False)
        abi12 = mySec.decode(abi12, False)
        abi13 = mySec.decode(abi13, False)
        abi14 = mySec.decode(abi14, False)
        abi15 = mySec.decode(abi15, False)
        abi16 = mySec.decode(abi16, False)
        abi17 = mySec.decode(abi17, False)
        abi18 = mySec.decode(abi18, False)
        abi19 = mySec.decode(abi19, False)

        abi20 = mySec.decode(abi20, False)
        abi21 = mySec.decode(abi21, False)
        abi22 = mySec.decode(abi22, False)
        abi23 = mySec.decode(abi23, False)
        abi24 = mySec.decode(abi24, False)
        abi25 = mySec.decode(abi25, False)
        abi26 = mySec.decode(abi26, False)
        abi27 = mySec.decode(abi27, False)
        abi28 = mySec.decode(abi28, False)
        abi29 = mySec.decode(abi29, False)

        abi30 = mySec.decode(abi30, False)
        abi31 = mySec.decode(abi31, False)
        abi32 = mySec.decode(abi32, False)
        abi33 = mySec.decode(abi33, False)
        abi34 = mySec.decode(abi34, False)
        abi35 = mySec.decode(abi35, False)
        abi36 = mySec.decode(abi36, False)
        abi37 = mySec.decode(abi37, False)
        abi38 = mySec.decode(abi38, False)
        abi39 = mySec.decode(abi39, False)

        abi40 = mySec.decode(abi40, False)
        abi41 = mySec.decode(abi41, False)
        abi42 = mySec.decode(abi42, False)
        abi43 = mySec.decode(abi43, False)
        abi44 = mySec.decode(abi44, False)
        abi45 = mySec.decode(abi45, False)
        abi46 = mySec.decode(abi46, False)
        abi47 = mySec.decode(abi47, False)
        abi48 = mySec.decode(abi48, False)
        abi49 = mySec.decode(abi49, False)

    End Sub

    ''' <summary>
    ''' Builds an unsaved local master user with full access. The defaults below are what a new row
    ''' gets on Insert unless the caller changes them.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        ' Created here so that code, decode and ReadByDatiUtente can run on this instance.
        mySec = New Security()

        rowguid = System.Guid.NewGuid()

        tipo = "locale"
        utente = ""
        password = ""
        ' A 64-character random salt drawn from the given character set. Load_Record uses the same
        ' call to fill in a salt that is missing.
        password_salt = Security.Create_salt(64, "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789!@#$%^&*()_+=][}{<>")
        nome = ""
        codice_fiscale = ""
        data_rilascio_password = "01/01/1800"
        abilitato = "S"
        replica = "N"
        utente_master = "S"
        guardia_medica = "N"
        segretaria = "N"
        sostituto = "N"

        ' A new record starts at "completo" for all fifty areas. Callers narrow it with
        ' Abilitazione_Guardia_Medica or by setting abi values one by one.
        Abilitazione_Completa()

        ultimo_accesso = CDate("01/01/1800")
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = CDate("01/01/1800")
        codice_regionale = ""
        ' The setter writes all four role flags, so medico becomes "S"'s counterpart from
        ' BoolToString(True) and the segretaria, sostituto and guardia_medica values set above are
        ' replaced.
        tipoUtente = enTipoUtente.Medico
        email = ""
        ' "NF" until a read or write replaces it.
        rc = "NF"
    End Sub

    ''' <summary>
    ''' Sets every abi0 to abi49 to "completo". Besides the constructors, Load_Record calls it for
    ''' the database owner and for local admins, which overrides their stored levels in memory.
    ''' </summary>
    Sub Abilitazione_Completa()
        abi0 = "completo" '"Dati Anagrafici"
        abi1 = "completo" '"Dati Amministrativi"
        abi2 = "completo" '"Famiglia"
        abi3 = "completo" '"Ricoveri"
        abi4 = "completo" '"Anamnesi"
        abi5 = "completo" '"Problemi"
        abi6 = "completo" '"Vaccinazioni"
        abi7 = "completo" '"Schede Geriatriche"
        abi8 = "completo" '"Diario Visite"
        abi9 = "completo" '"Monitoraggio"

        abi10 = "completo" ' Bacheca
        abi11 = "completo" '"Terapia"
        abi12 = "completo" '"Ricette Precedenti"
        abi13 = "completo" '"Protocolli Farmaci"
        abi14 = "completo" '"Esami Laboratorio"
        abi15 = "completo" '"Altri Esami"
        abi16 = "completo" '"Esiti Esami Laboratorio"
        abi17 = "completo" '"Esiti Altri Esami"
        abi18 = "completo" '"Protocolli Esami"
        abi19 = "completo" '"Certificati INPS"

        abi20 = "completo" '"Altri Certificati"
        abi21 = "completo" '"Fatture"
        abi22 = "completo" '"Esenzioni"
        abi23 = "completo" '"Promemoria"
        abi24 = "completo" '"Contatti"
        abi25 = "completo" '"Agenda"
        abi26 = "completo" '"Prestazioni Extra"
        abi27 = "completo" '"Strumenti"
        abi28 = "completo" '"Eventi"
        abi29 = "completo" '"Quadro_Sintetico"

        abi30 = "completo" '"Menu Configura"
        abi31 = "completo" '"Menu Attivita"
        abi32 = "completo" '"Elenco Assistiti"
        abi33 = "completo" '"Documenti Allegati"
        abi34 = "completo" '"Monitoraggio Diabete"
        abi35 = "completo"

        abi36 = "completo"
        abi37 = "completo"
        abi38 = "completo"
        abi39 = "completo"

        abi40 = "completo"
        abi41 = "completo"
        abi42 = "completo"
        abi43 = "completo"
        abi44 = "completo"
        abi45 = "completo"
        abi46 = "completo"
        abi47 = "completo"
        abi48 = "completo"
        abi49 = "completo"
    End Sub

    ''' <summary>
    ''' Profile with read access to most areas, full access to Diario Visite, Agenda, Strumenti,
    ''' Eventi, Quadro_Sintetico and Menu Configura, and no access to therapy, exam orders,
    ''' invoices, extra services and attachments.
    ''' </summary>
    Sub Abilitazione_Guardia_Medica()
        abi0 = "lettura" '"Dati Anagrafici"
        abi1 = "lettura" '"Dati Amministrativi"
        abi2 = "lettura" '"Famiglia"
        abi3 = "lettura" '"Ricoveri"
        abi4 = "lettura" '"Anamnesi"
        abi5 = "lettura" '"Problemi"
        abi6 = "lettura" '"Vaccinazioni"
        abi7 = "lettura" '"Schede Geriatriche"
        abi8 = "completo" '"Diario Visite"
        abi9 = "lettura" '"Monitoraggio"

        abi10 = "lettura" ' Bacheca
        abi11 = "nessun accesso" '"Terapia"
        abi12 = "lettura" '"Ricette Precedenti"
        abi13 = "nessun accesso" '"Protocolli Farmaci"
        abi14 = "nessun accesso" '"Esami Laboratorio"
        abi15 = "nessun accesso" '"Altri Esami"
        abi16 = "lettura" '"Esiti Esami Laboratorio"
        abi17 = "lettura" '"Esiti Altri Esami"
        abi18 = "nessun accesso" '"Protocolli Esami"
        abi19 = "lettura" '"Certificati INPS"

        abi20 = "lettura" '"Altri Certificati"
        abi21 = "nessun accesso" '"Fatture"
        abi22 = "lettura" '"Esenzioni"
        abi23 = "lettura" '"Promemoria"
        abi24 = "lettura" '"Contatti"
        abi25 = "completo" '"Agenda"
        abi26 = "nessun accesso" '"Prestazioni Extra"
        abi27 = "completo" '"Strumenti"
        abi28 = "completo" '"Eventi"
        abi29 = "completo" '"Quadro_Sintetico"

        abi30 = "completo" '"Menu Configura"
        abi31 = "lettura" '"Menu Attivita"
        ' "con consenso" maps to pazienti_con_consenso (128), which is above every other level.
        ' LivelloAbilitazione_Lettura and LivelloAbilitazione_Modifica therefore also return True
        ' for Elenco_Assistiti.
        abi32 = "con consenso" '"Elenco Assistiti"
        abi33 = "nessun accesso" '"Documenti Allegati"
        abi34 = "lettura" '"Monitoraggio Diabete"
        abi35 = "lettura"

        abi36 = "lettura"
        abi37 = "lettura"
        abi38 = "lettura"
        abi39 = "lettura"

        abi40 = "lettura"
        abi41 = "lettura"
        abi42 = "lettura"
        abi43 = "lettura"
        abi44 = "lettura"
        abi45 = "lettura"
        abi46 = "lettura"
        abi47 = "lettura"
        abi48 = "lettura"
        abi49 = "lettura"
    End Sub

    ''' <summary>
    ''' Gives the same fifty "completo" values as Abilitazione_Completa.
    ''' </summary>
    Sub Abilitazione_Segretaria()
        abi0 = "completo" '"Dati Anagrafici"
        abi1 = "completo" '"Dati Amministrativi"
        abi2 = "completo" '"Famiglia"
        abi3 = "completo" '"Ricoveri"
        abi4 = "completo" '"Anamnesi"
        abi5 = "completo" '"Problemi"
        abi6 = "completo" '"Vaccinazioni"
        abi7 = "completo" '"Schede Geriatriche"
        abi8 = "completo" '"Diario Visite"
        abi9 = "completo" '"Monitoraggio"

        abi10 = "completo" ' Bacheca
        abi11 = "completo" '"Terapia"
        abi12 = "completo" '"Ricette Precedenti"
        abi13 = "completo" '"Protocolli Farmaci"
        abi14 = "completo" '"Esami Laboratorio"
        abi15 = "completo" '"Altri Esami"
        abi16 = "completo" '"Esiti Esami Laboratorio"
        abi17 = "completo" '"Esiti Altri Esami"
        abi18 = "completo" '"Protocolli Esami"
        abi19 = "completo" '"Certificati INPS"

        abi20 = "completo" '"Altri Certificati"
        abi21 = "completo" '"Fatture"
        abi22 = "completo" '"Esenzioni"
        abi23 = "completo" '"Promemoria"
        abi24 = "completo" '"Contatti"
        abi25 = "completo" '"Agenda"
        abi26 = "completo" '"Prestazioni Extra"
        abi27 = "completo" '"Strumenti"
        abi28 = "completo" '"Eventi"
        abi29 = "completo" '"Quadro_Sintetico"

        abi30 = "completo" '"Menu Configura"
        abi31 = "completo" '"Menu Attivita"
        abi32 = "completo" '"Elenco Assistiti"
        abi33 = "completo" '"Documenti Allegati"
        abi34 = "completo" '"Monitoraggio Diabete"
        abi35 = "completo"

        abi36 = "completo"
        abi37 = "completo"
        abi38 = "completo"
        abi39 = "completo"
        abi40 = "completo"
        abi41 = "completo"
        abi42 = "completo"
        abi43 = "completo"
        abi44 = "completo"
        abi45 = "completo"
        abi46 = "completo"
        abi47 = "completo"
        abi48 = "completo"
        abi49 = "completo"
    End Sub

    <XmlIgnore()> _
    ReadOnly Property cognome_e_nome As String
        Get
            ' Joins cognome and nome with one space and passes the result to eTrim with 0. For
            ' cognome "ROSSI" and nome "MARIO" the input is "ROSSI MARIO".
            Return eTrim(cognome & " " & nome, 0)
        End Get
    End Property

    <XmlIgnore()> _
    ReadOnly Property isMedico As Boolean
        Get
            ' Exact comparison, so "s" or "" counts as not a doctor.
            Return medico = "S"
        End Get
    End Property
    <XmlIgnore()> _
    ReadOnly Property is_admin As Boolean
        Get
            ' Uses And rather than AndAlso, so both comparisons always run. Both are plain string
            ' comparisons, so the result is the same.
            Return utente_master = "S" And tipo = "locale"
        End Get
    End Property

    ''' <summary>
    ''' Default indexed property taking the database. It is true when db.Titolare exists and its
    ''' titolare_archivio equals utente. AndAlso keeps the comparison from running when Titolare is
    ''' Nothing.
    ''' </summary>
    <XmlIgnore()> _
    Default ReadOnly Property is_db_owner(ByVal db As SQL) As Boolean
        Get
            Return Not db.Titolare Is Nothing AndAlso utente = db.Titolare.titolare_archivio
        End Get
    End Property


    <XmlIgnore()> _
    ReadOnly Property isOperatoreDiStudio As Boolean
        Get
            Return segretaria = "S"
        End Get
    End Property
    <XmlIgnore()> _
    ReadOnly Property isSostituto As Boolean
        Get
            Return sostituto = "S"
        End Get
    End Property
    <XmlIgnore()> _
    ReadOnly Property isGuardiaMedica As Boolean
        Get
            Return guardia_medica = "S"
        End Get
    End Property

    ''' <summary>
    ''' Role derived from the four "S"/"N" flags. Sconosciuto means no flag is "S".
    ''' </summary>
    Public Enum enTipoUtente
        Sconosciuto
        Medico
        Personale_di_studio
        Sostituto
        Guardia_medica
    End Enum

    <XmlIgnore()> _
    Public Property tipoUtente As enTipoUtente
        Get
            ' Checks the flags in a fixed order. A row with both medico and segretaria set to "S"
            ' reports Medico.
            If isMedico Then
                Return enTipoUtente.Medico
            ElseIf isOperatoreDiStudio Then
                Return enTipoUtente.Personale_di_studio
            ElseIf isSostituto Then
                Return enTipoUtente.Sostituto
            ElseIf isGuardiaMedica Then
                Return enTipoUtente.Guardia_medica
            End If
            Return enTipoUtente.Sconosciuto
        End Get
        Set(value As enTipoUtente)

            ' Each flag receives BoolToString of whether it matches the chosen role, so only the
            ' matching flag gets the true value. Assigning Sconosciuto clears all four.
            medico = ValidateData.BoolToString(value = enTipoUtente.Medico)
            segretaria = ValidateData.BoolToString(value = enTipoUtente.Personale_di_studio)
            sostituto = ValidateData.BoolToString(value = enTipoUtente.Sostituto)
            guardia_medica = ValidateData.BoolToString(value = enTipoUtente.Guardia_medica)

        End Set
    End Property

    ''' <summary>
    ''' The numeric order matters: the LivelloAbilitazione_* helpers compare with &gt;=, and 128
    ''' ranks "con consenso" above completo (4).
    ''' </summary>
    Public Enum enLivelloAbilitazioneUtente
        nessun_accesso = 1
        lettura = 2
        modifica = 3
        completo = 4
        pazienti_con_consenso = 128
    End Enum

    ''' <summary>
    ''' Each value maps to one letter of abilitato through stato_utente. abilitato is written back
    ''' as "S".
    ''' </summary>
    Public Enum enStatoUtente
        abilitato
        disabilitato
        in_attesa_di_abilitazione    'R (Richiesta)
        password_iniziale
        disattivato        'D (Disactivate)
        cancellato         'C (Cancellato)
    End Enum

    ''' <summary>
    ''' Fills in the author if it is empty, runs a plain INSERT, and then Update, which stamps the
    ''' update fields and runs the upsert on the new row. If the INSERT fails, its rc is returned
    ''' and Update does not run.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL) As String
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = getInsertQuery(DB)
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = Update(DB)
        Return rc
    End Function

    ''' <summary>
    ''' Same two steps as Insert, but with no author or date stamping, so the audit values already
    ''' in the object are kept.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String
        Dim strSQL As String = getInsertQuery(DB)
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' Stamps the update date and the current user's code, then writes through UpdateNet.
    ''' </summary>
    Public Function Update(ByRef DB As SQL) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False)
        Return rc
    End Function

    ''' <summary>
    ''' With return_script, returns the upsert statement plus ";" without running it. Building the
    ''' statement still runs code and decode when the archive is networked.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False) As String
        Dim strSQL As String = getUpsertQuery(DB)
        If return_script Then Return strSQL & ";"
        rc = DB.ExecCommand(strSQL)
        Return rc
    End Function

    ''' <summary>
    ''' Upsert on seltaren_utenti. The empty string and False go straight to
    ''' query_builder.upsertQuery.
    ''' </summary>
    Private Function getUpsertQuery(ByVal DB As SQL) As String
        Dim q As New query_builder
        setUpQueryValues(q, DB)
        Return q.upsertQuery(TableName, "", False)
    End Function

    ''' <summary>
    ''' Same column values as the other builders, passed to query_builder.updateQuery with an empty
    ''' second argument.
    ''' </summary>
    Private Function getUpdateQuery(ByVal DB As SQL) As String
        Dim q As New query_builder
        setUpQueryValues(q, DB)
        Return q.updateQuery(TableName, "")
    End Function

    ''' <summary>
    ''' Plain insert of the same column values, used by Insert and InsertNet before their upsert.
    ''' </summary>
    Private Function getInsertQuery(ByVal DB As SQL) As String
        Dim q As New query_builder
        setUpQueryValues(q, DB)
        Return q.insertQuery(TableName, False)
    End Function

    ''' <summary>
    ''' Fills q.campi with every stored column. For a networked archive it encodes the fields first
    ''' and decodes them after the last Add, so the query holds encoded values while this object is
    ''' left in plain text. Any new field must be added between those two calls.
    ''' </summary>
    Private Sub setUpQueryValues(ByRef q As query_builder, ByVal DB As SQL)
        If DB.Archivio_Rete <> "" Then code()

        q.campi.Add("rowguid", ValidateData.SQLGuid(rowguid))
        q.campi.Add("password", ValidateData.SQLString(password, 0, True))
        q.campi.Add("password_salt", ValidateData.SQLString(password_salt, 0, True))
        q.campi.Add("tipo", ValidateData.SQLString(tipo, 0, True))
        ' utente, nome, cognome and codice_fiscale are stored in upper case, and ToUpper needs
        ' each of them to be non-Nothing here.
        q.campi.Add("utente", ValidateData.SQLString(utente.ToUpper(), 0, True))
        q.campi.Add("nome", ValidateData.SQLString(nome.ToUpper(), 0, True))
        q.campi.Add("cognome", ValidateData.SQLString(cognome.ToUpper(), 0, True))
        q.campi.Add("codice_fiscale", ValidateData.SQLString(codice_fiscale.ToUpper(), 0, True))
        q.campi.Add("data_rilascio_password", ValidateData.SQLDateTime(data_rilascio_password))
        ' mesi_scadenza has no property and is always written as 3.
        q.campi.Add("mesi_scadenza", CStr(3))
        q.campi.Add("abilitato", ValidateData.SQLString(abilitato, 0, True))
        q.campi.Add("replica", ValidateData.SQLString(replica, 0, True))
        q.campi.Add("utente_master", ValidateData.SQLString(utente_master, 0, True))
        q.campi.Add("guardia_medica", ValidateData.SQLString(guardia_medica, 0, True))
        q.campi.Add("segretaria", ValidateData.SQLString(segretaria, 0, True))
        q.campi.Add("medico", ValidateData.SQLString(medico, 0, True))
        q.campi.Add("sostituto", ValidateData.SQLString(sostituto, 0, True))
        q.campi.Add("codice_regionale", ValidateData.SQLString(codice_regionale, 0, True))
        q.campi.Add("ultimo_accesso", ValidateData.SQLDateTime(ultimo_accesso))

        q.campi.Add("abi0", ValidateData.SQLString(abi0, 0, True))
        q.campi.Add("abi1", ValidateData.SQLString(abi1, 0, True))
        q.campi.Add("abi2", ValidateData.SQLString(abi2, 0, True))
        q.campi.Add("abi3", ValidateData.SQLString(abi3, 0, True))
        q.campi.Add("abi4", ValidateData.SQLString(abi4, 0, True))
        q.campi.Add("abi5", ValidateData.SQLString(abi5, 0, True))
        q.campi.Add("abi6", ValidateData.SQLString(abi6, 0, True))
        q.campi.Add("abi7", ValidateData.SQLString(abi7, 0, True))
        q.campi.Add("abi8", ValidateData.SQLString(abi8, 0, True))
        q.campi.Add("abi9", ValidateData.SQLString(abi9, 0, True))

        q.campi.Add("abi10", ValidateData.SQLString(abi10, 0, True))
        q.campi.Add("abi11", ValidateData.SQLString(abi11, 0, True))
        q.campi.Add("abi12", ValidateData.SQLString(abi12, 0, True))
        q.campi.Add("abi13", ValidateData.SQLString(abi13, 0, True))
        q.campi.Add("abi14", ValidateData.SQLString(abi14, 0, True))
        q.campi.Add("abi15", ValidateData.SQLString(abi15, 0, True))
        q.campi.Add("abi16", ValidateData.SQLString(abi16, 0, True))
        q.campi.Add("abi17", ValidateData.SQLString(abi17, 0, True))
        q.campi.Add("abi18", ValidateData.SQLString(abi18, 0, True))
        q.campi.Add("abi19", ValidateData.SQLString(abi19, 0, True))

        q.campi.Add("abi20", ValidateData.SQLString(abi20, 0, True))
        q.campi.Add("abi21", ValidateData.SQLString(abi21, 0, True))
        q.campi.Add("abi22", ValidateData.SQLString(abi22, 0, True))
        q.campi.Add("abi23", ValidateData.SQLString(abi23, 0, True))
        q.campi.Add("abi24", ValidateData.SQLString(abi24, 0, True))
        q.campi.Add("abi25", ValidateData.SQLString(abi25, 0, True))
        q.campi.Add("abi26", ValidateData.SQLString(abi26, 0, True))
        q.campi.Add("abi27", ValidateData.SQLString(abi27, 0, True))
        q.campi.Add("abi28", ValidateData.SQLString(abi28, 0, True))
        q.campi.Add("abi29", ValidateData.SQLString(abi29, 0, True))

        q.campi.Add("abi30", ValidateData.SQLString(abi30, 0, True))
        q.campi.Add("abi31", ValidateData.SQLString(abi31, 0, True))
        q.campi.Add("abi32", ValidateData.SQLString(abi32, 0, True))
        q.campi.Add("abi33", ValidateData.SQLString(abi33, 0, True))
        q.campi.Add("abi34", ValidateData.SQLString(abi34, 0, True))
        q.campi.Add("abi35", ValidateData.SQLString(abi35, 0, True))
        q.campi.Add("abi36", ValidateData.SQLString(abi36, 0, True))
        q.campi.Add("abi37", ValidateData.SQLString(abi37, 0, True))
        q.campi.Add("abi38", ValidateData.SQLString(abi38, 0, True))
        q.campi.Add("abi39", ValidateData.SQLString(abi39, 0, True))

        q.campi.Add("abi40", ValidateData.SQLString(abi40, 0, True))
        q.campi.Add("abi41", ValidateData.SQLString(abi41, 0, True))
        q.campi.Add("abi42", ValidateData.SQLString(abi42, 0, True))
        q.campi.Add("abi43", ValidateData.SQLString(abi43, 0, True))
        q.campi.Add("abi44", ValidateData.SQLString(abi44, 0, True))
        q.campi.Add("abi45", ValidateData.SQLString(abi45, 0, True))
        q.campi.Add("abi46", ValidateData.SQLString(abi46, 0, True))
        q.campi.Add("abi47", ValidateData.SQLString(abi47, 0, True))
        q.campi.Add("abi48", ValidateData.SQLString(abi48, 0, True))
        q.campi.Add("abi49", ValidateData.SQLString(abi49, 0, True))

        q.campi.Add("email", ValidateData.SQLString(email, 0, True))
        q.campi.Add("inserimento_data", ValidateData.SQLDateTime(inserimento_data))
        q.campi.Add("inserimento_medico", ValidateData.SQLString(inserimento_medico, 0, True))
        q.campi.Add("aggiornamento_data", ValidateData.SQLDateTime(aggiornamento_data))
        q.campi.Add("aggiornamento_medico", ValidateData.SQLString(aggiornamento_medico, 0, True))
        ' token_postazione is always written as an empty SQL string, replacing whatever the row
        ' held.
        q.campi.Add("token_postazione", "''")

        ' Only a networked archive restores plain values and stamps ultima_sincronizzazione with
        ' the current time. Otherwise that column is not sent.
        If DB.Archivio_Rete <> "" Then
            decode()
            q.campi.Add("ultima_sincronizzazione", ValidateData.SQLDateTime(Now))
        End If
    End Sub

    ''' <summary>
    ''' The Guid is wrapped in braces inside quotes. Read keeps only the first row, or "NF" when
    ''' none matches.
    ''' </summary>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM seltaren_utenti WHERE rowguid = '{" & _rowguid.ToString() & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Matches on utente alone. When several rows share the name, ordering by ultimo_accesso
    ''' descending makes Read load the one with the latest access.
    ''' </summary>
    <Obsolete("Usare la funzione ReadByDatiUtente")> _
    Public Function ReadByNomeUtente(ByVal nomeUtente As String, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM seltaren_utenti WHERE utente = " & ValidateData.SQLString(nomeUtente, 0, True) & " ORDER BY ultimo_accesso DESC"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Matches on both utente and codice_fiscale. In a networked archive, codice_fiscale is passed
    ''' through mySec.code first because the stored column holds encoded values. utente is compared
    ''' as given, since code never touches it.
    ''' </summary>
    Public Function ReadByDatiUtente(ByVal nomeUtente As String, ByVal codice_fiscale As String, ByRef DB As SQL) As String
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE utente = {1} AND codice_fiscale = {2} ", TableName, ValidateData.SQLString(nomeUtente, 0, True), If(DB.Archivio_Rete = "", ValidateData.SQLString(codice_fiscale, 0, True), ValidateData.SQLString(mySec.code(codice_fiscale, False), 0, True)))
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Loads every row into a dictionary keyed by rowguid, and a later row with the same Guid
    ''' replaces an earlier one. When getView fails, the error is dropped and an empty dictionary
    ''' comes back. Each Load_Record call can also write to the database.
    ''' </summary>
    Public Shared Function getListaUtenti(ByRef DB As SQL) As Dictionary(Of Guid, Record_Utenti)
        Dim strSQL As String = String.Format("SELECT * FROM {0}", TableName)
        Dim Dw As New myDataView
        Dim lista As New Dictionary(Of Guid, Record_Utenti)
        Dim esito As String = DB.getView(Dw, strSQL, TableName)
        If esito = "OK" Then
            For riga As Integer = 0 To Dw.Count - 1
                Dim recUtente As New Record_Utenti
                recUtente.Load_Record(Dw, DB, riga)
                lista(recUtente.rowguid) = recUtente
            Next
        End If
        Return lista
    End Function

    ''' <summary>
    ''' Runs the query and loads the first row. The result is "NF" for an empty result and the
    ''' getView status on failure.
    ''' </summary>
    Public Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then Return rc
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Copies row riga of the view into this object, then runs several steps in order: decode for a
    ''' networked archive, role inference, full access for owner or admin, password and salt repair
    ''' with a write-back, and rowguid replacement. Returns "NF" when the view is empty, or the
    ''' failing write's rc.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            ' A direct cast, so a DBNull rowguid would throw instead of getting a default.
            rowguid = CType(Dw(riga)("rowguid"), Guid)
            tipo = Dw.getStringValue(riga, "tipo", True)
            password = Dw.getStringValue(riga, "password", True)
            password_salt = Dw.getStringValue(riga, "password_salt", True)
            email = Dw.getStringValue(riga, "email", True)
            utente = Dw.getStringValue(riga, "utente", True)
            nome = Dw.getStringValue(riga, "nome", True)
            cognome = Dw.getStringValue(riga, "cognome", True)
            codice_fiscale = Dw.getStringValue(riga, "codice_fiscale", True)
            data_rilascio_password = Dw.getDateTimeValue(riga, "data_rilascio_password")
            abilitato = Dw.getStringValue(riga, "abilitato", True)
            replica = Dw.getStringValue(riga, "replica", True)
            utente_master = Dw.getStringValue(riga, "utente_master", True)
            guardia_medica = Dw.getStringValue(riga, "guardia_medica", True)
            segretaria = Dw.getStringValue(riga, "segretaria", True)
            medico = Dw.getStringValue(riga, "medico", True)
            sostituto = Dw.getStringValue(riga, "sostituto", True)
            codice_regionale = Dw.getStringValue(riga, "codice_regionale", True)
            ultimo_accesso = Dw.getDateTimeValue(riga, "ultimo_accesso")

            abi0 = Dw.getStringValue(riga, "abi0", True)
            abi1 = Dw.getStringValue(riga, "abi1", True)
            abi2 = Dw.getStringValue(riga, "abi2", True)
            abi3 = Dw.getStringValue(riga, "abi3", True)
            abi4 = Dw.getStringValue(riga, "abi4", True)
            abi5 = Dw.getStringValue(riga, "abi5", True)
            abi6 = Dw.getStringValue(riga, "abi6", True)
            abi7 = Dw.getStringValue(riga, "abi7", True)
            abi8 = Dw.getStringValue(riga, "abi8", True)
            abi9 = Dw.getStringValue(riga, "abi9", True)

            abi10 = Dw.getStringValue(riga, "abi10", True)
            abi11 = Dw.getStringValue(riga, "abi11", True)
            abi12 = Dw.getStringValue(riga, "abi12", True)
            abi13 = Dw.getStringValue(riga, "abi13", True)
            abi14 = Dw.getStringValue(riga, "abi14", True)
            abi15 = Dw.getStringValue(riga, "abi15", True)
            abi16 = Dw.getStringValue(riga, "abi16", True)
            abi17 = Dw.getStringValue(riga, "abi17", True)
            abi18 = Dw.getStringValue(riga, "abi18", True)
            abi19 = Dw.getStringValue(riga, "abi19", True)

            abi20 = Dw.getStringValue(riga, "abi20", True)
            abi21 = Dw.getStringValue(riga, "abi21", True)
            abi22 = Dw.getStringValue(riga, "abi22", True)
            abi23 = Dw.getStringValue(riga, "abi23", True)
            abi24 = Dw.getStringValue(riga, "abi24", True)
            abi25 = Dw.getStringValue(riga, "abi25", True)
            abi26 = Dw.getStringValue(riga, "abi26", True)
            abi27 = Dw.getStringValue(riga, "abi27", True)
            abi28 = Dw.getStringValue(riga, "abi28", True)
            abi29 = Dw.getStringValue(riga, "abi29", True)

            abi30 = Dw.getStringValue(riga, "abi30", True)
            abi31 = Dw.getStringValue(riga, "abi31", True)
            abi32 = Dw.getStringValue(riga, "abi32", True)
            abi33 = Dw.getStringValue(riga, "abi33", True)
            abi34 = Dw.getStringValue(riga, "abi34", True)
            abi35 = Dw.getStringValue(riga, "abi35", True)
            abi36 = Dw.getStringValue(riga, "abi36", True)
            abi37 = Dw.getStringValue(riga, "abi37", True)
            abi38 = Dw.getStringValue(riga, "abi38", True)
            abi39 = Dw.getStringValue(riga, "abi39", True)

            abi40 = Dw.getStringValue(riga, "abi40", True)
            abi41 = Dw.getStringValue(riga, "abi41", True)
            abi42 = Dw.getStringValue(riga, "abi42", True)
            abi43 = Dw.getStringValue(riga, "abi43", True)
            abi44 = Dw.getStringValue(riga, "abi44", True)
            abi45 = Dw.getStringValue(riga, "abi45", True)
            abi46 = Dw.getStringValue(riga, "abi46", True)
            abi47 = Dw.getStringValue(riga, "abi47", True)
            abi48 = Dw.getStringValue(riga, "abi48", True)
            abi49 = Dw.getStringValue(riga, "abi49", True)

            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

            ' Must run before the codice_fiscale comparison below, which compares plain text
            ' against the owner's code.
            If DB.Archivio_Rete <> "" Then decode()

            ' A row with no role flag set whose codice_fiscale equals the owner's code becomes
            ' Medico. This rewrites all four flags in memory.
            If tipoUtente = enTipoUtente.Sconosciuto AndAlso codice_fiscale = GB.obj_Titolare.Codice_Fiscale_Titolare Then tipoUtente = enTipoUtente.Medico

            ' Owner or local admin gets "completo" everywhere in memory. If the repair below
            ' writes the row, these levels are stored too.
            If is_db_owner(DB) Or is_admin Then Abilitazione_Completa()

            ' No salt stored: a new salt is generated, and the password is cleared first when
            ' access control is off (controllo_accessi = "N"). The stored password value is then
            ' hashed with the new salt and upserted. A failed write returns its rc.
            If String.IsNullOrEmpty(password_salt) Then
                password_salt = Security.Create_salt(64, "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789!@#$%^&*()_+=][}{<>")
                If GB.MyDB.Config.controllo_accessi = "N" Then password = ""
                password = Security.Passwords.Hash_case_insensitive_password(password, password_salt)
                rc = UpdateNet(DB, False)
                If rc <> "OK" Then Return rc
            ElseIf String.IsNullOrEmpty(password) Then
                password = Security.Passwords.Hash_case_insensitive_password(password, password_salt)
                rc = UpdateNet(DB, False)
                If rc <> "OK" Then Return rc
            End If

            ' A rowguid equal to SQL.vguid(utente) is replaced with a random one. The shallow copy
            ' keeps the old Guid, the row is inserted under the new Guid, and only after that
            ' succeeds is the old row deleted with tipo_canc "FIX", so a failed insert leaves the
            ' original row in place.
            If rowguid = SQL.vguid(utente) Then
                Dim copia As Record_Utenti = CType(Me.MemberwiseClone, Record_Utenti)
                rowguid = System.Guid.NewGuid()
                aggiornamento_data = Now
                rc = InsertNet(DB)
                If rc = "OK" Then rc = copia.Delete(DB, "FIX")
                Return rc
            End If

            ' Reached only when neither the repair writes nor the Guid replacement returned early.
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' The row is removed first, then a tombstone with the same rowguid, stamp and tipo_canc goes
    ''' into seltaren_cancellazioni. A failed delete writes no tombstone. A failed tombstone insert
    ''' returns its error with the row already gone. The default tipo_canc is "AUT"; Load_Record
    ''' passes "FIX".
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        ' Also sets abilitato to "C" on this object, although the row itself is removed and not
        ' updated.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        stato_utente = enStatoUtente.cancellato
        Dim strSQL As String = "DELETE FROM seltaren_utenti WHERE rowguid = '{" & rowguid.ToString() & "}'"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then Return rc
        ' The tombstone records the table name, the deleted Guid, the stamp set above and the
        ' deletion type.
        strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & ValidateData.SQLString(TableName, 0, True) & "," & ValidateData.SQLGuid(rowguid) & "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        Return rc
    End Function

    ''' <summary>
    ''' Removes every row whose abilitato is 'T' in one statement and returns the ExecCommand
    ''' status. Such rows would otherwise read as abilitato through stato_utente.
    ''' </summary>
    Public Shared Function DeleteTemporaryUsers(ByRef DB As SQL) As String
        Dim strSQL As String = String.Format("DELETE FROM {0} WHERE abilitato = {1}", TableName, "'T'")
        Dim esito As String = DB.ExecCommand(strSQL)
        Return esito
    End Function

    ''' <summary>
    ''' Picks the abi value for the area: abi0 to abi34 are mapped, and abi35 to abi49 are never
    ''' read here. An unmapped DbObj or unrecognized text leaves the function without a Return, so
    ''' it yields 0, which is below nessun_accesso (1). Every &gt;= check then fails; for example,
    ''' abi11 = "" gives 0.
    ''' </summary>
    Public Function LivelloAbilitazione(ByVal oggetto As DbObj) As enLivelloAbilitazioneUtente
        Dim vaccesso As String = ""
        Select Case oggetto
            Case DbObj.Dati_Anagrafici : vaccesso = abi0
            Case DbObj.Dati_Amministrativi : vaccesso = abi1
            Case DbObj.Famiglia : vaccesso = abi2
            Case DbObj.Ricoveri : vaccesso = abi3

            Case DbObj.Anamnesi : vaccesso = abi4
            Case DbObj.Problemi : vaccesso = abi5
            Case DbObj.Vaccinazioni : vaccesso = abi6
            Case DbObj.Schede_Geriatriche : vaccesso = abi7

            Case DbObj.Diario_Visite : vaccesso = abi8
            Case DbObj.Monitoraggio : vaccesso = abi9

            Case DbObj.Bacheca_Annotazioni : vaccesso = abi10

            Case DbObj.Terapia : vaccesso = abi11

            Case DbObj.Ricette_Precedenti : vaccesso = abi12
            Case DbObj.Protocolli_Farmaci : vaccesso = abi13
            Case DbObj.Esami_Laboratorio : vaccesso = abi14
            Case DbObj.Altri_Esami : vaccesso = abi15
            Case DbObj.Esiti_Esami_Laboratorio : vaccesso = abi16
            Case DbObj.Esiti_Altri_Esami : vaccesso = abi17
            Case DbObj.Protocolli_Esami : vaccesso = abi18

            Case DbObj.Certificati_INPS : vaccesso = abi19
            Case DbObj.Altri_Certificati : vaccesso = abi20

            Case DbObj.Fatture : vaccesso = abi21
            Case DbObj.Esenzioni : vaccesso = abi22
            Case DbObj.Promemoria : vaccesso = abi23

            Case DbObj.Contatti : vaccesso = abi24

            Case DbObj.Agenda : vaccesso = abi25

            Case DbObj.Prestazioni_Extra : vaccesso = abi26

            Case DbObj.Menu_Strumenti : vaccesso = abi27

            Case DbObj.Eventi : vaccesso = abi28

            Case DbObj.Quadro_Sintetico : vaccesso = abi29

            Case DbObj.Menu_Configura : vaccesso = abi30
            Case DbObj.Menu_Attivita : vaccesso = abi31

            Case DbObj.Elenco_Assistiti : vaccesso = abi32

            Case DbObj.Documenti_Allegati : vaccesso = abi33

            Case DbObj.Monitoraggio_Diabete : vaccesso = abi34
        End Select
        ' Exact, case-sensitive text match. "Lettura" with a capital letter is not recognized and
        ' falls through to 0.
        Select Case vaccesso
            Case "nessun accesso" : Return enLivelloAbilitazioneUtente.nessun_accesso
            Case "lettura" : Return enLivelloAbilitazioneUtente.lettura
            Case "modifica" : Return enLivelloAbilitazioneUtente.modifica
            Case "completo" : Return enLivelloAbilitazioneUtente.completo
            Case "con consenso" : Return enLivelloAbilitazioneUtente.pazienti_con_consenso
        End Select
    End Function

    ''' <summary>
    ''' True only for "completo". "con consenso" (128) does not count here, because this test is an
    ''' equality, not a &gt;= comparison.
    ''' </summary>
    Public Function LivelloAbilitazione_Completo(ByVal oggetto As DbObj) As Boolean
        Return LivelloAbilitazione(oggetto) = enLivelloAbilitazioneUtente.completo
    End Function

    ''' <summary>
    ''' True for modifica, completo and "con consenso". For example, lettura (2) gives False.
    ''' </summary>
    Public Function LivelloAbilitazione_Modifica(ByVal oggetto As DbObj) As Boolean
        Return LivelloAbilitazione(oggetto) >= enLivelloAbilitazioneUtente.modifica
    End Function

    ''' <summary>
    ''' Uses the same threshold as LivelloAbilitazione_Modifica, so inserting and editing are
    ''' allowed together.
    ''' </summary>
    Public Function LivelloAbilitazione_Inserimento(ByVal oggetto As DbObj) As Boolean
        Return LivelloAbilitazione(oggetto) >= enLivelloAbilitazioneUtente.modifica
    End Function

    ''' <summary>
    ''' Any recognized level except nessun accesso passes. Unrecognized text, which yields 0, fails.
    ''' </summary>
    Public Function LivelloAbilitazione_Lettura(ByVal oggetto As DbObj) As Boolean
        Return LivelloAbilitazione(oggetto) >= enLivelloAbilitazioneUtente.lettura
    End Function

    ''' <summary>
    ''' Only "con consenso" reaches 128, so this returns True just for that value of abi32.
    ''' </summary>
    Public Function LivelloAbilitazione_Solo_Pazienti_Consenso() As Boolean
        Return LivelloAbilitazione(DbObj.Elenco_Assistiti) >= enLivelloAbilitazioneUtente.pazienti_con_consenso
    End Function

    ''' <summary>
    ''' Unlike the parameterless constructor, it leaves mySec as Nothing, stamps both audit authors
    ''' with the given code, and sets neither sostituto, medico, email, codice_regionale nor rc.
    ''' </summary>
    Public Sub New(ByVal CodiceFiscaleUtente As String)

        MyBase.New()

        mySec = Nothing

        rowguid = System.Guid.NewGuid()

        tipo = "locale"
        utente = ""
        password = ""
        password_salt = Security.Create_salt(64, "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789!@#$%^&*()_+=][}{<>")
        nome = ""
        codice_fiscale = ""
        data_rilascio_password = "01/01/1800"
        abilitato = "S"
        replica = "N"
        utente_master = "S"
        guardia_medica = "N"
        segretaria = "N"

        Abilitazione_Completa()

        ultimo_accesso = CDate("01/01/1800")

        inserimento_medico = CodiceFiscaleUtente
        aggiornamento_medico = CodiceFiscaleUtente
        inserimento_data = Now
        aggiornamento_data = Now
        ultima_sincronizzazione = CDate("01/01/1800")

    End Sub

    ''' <summary>
    ''' Turns DBNull, or any value CDate cannot convert, into 01/01/1800, which is the same date
    ''' under either day/month order.
    ''' </summary>
    Function getDateTimeValue(ByVal obj As Object) As Date
        Try
            If obj Is DBNull.Value Then
                Return "01/01/1800"
            End If
            Return CDate(obj)
        Catch ex As Exception
            Return "01/01/1800"
        End Try
    End Function

    ''' <summary>
    ''' Offline counterpart of an update: finds the first row of Ds.Tables(0) whose utente equals
    ''' nomeutente and overwrites a subset of its columns with this object's values. The result is
    ''' "NF" when there is no match and "OK" otherwise. The return type is undeclared, so it is
    ''' Object.
    ''' </summary>
    Function Update_Disconnesso(ByVal Ds As System.Data.DataSet, ByVal nomeutente As String)

        Dim dtTable As System.Data.DataTable

        dtTable = Ds.Tables(0)
        Dim found As Boolean = False
        Dim r As Integer = 0
        ' Exit For leaves r on the matching row. When nothing matches, found stays False and r is
        ' not used.
        For r = 0 To dtTable.Rows.Count - 1
            If dtTable.Rows(r).Item("utente") = nomeutente Then
                found = True
                Exit For
            End If
        Next
        If Not found Then Return "NF"

        ' The row takes this object's rowguid, so its identity in the DataSet follows the object
        ' even if it differed before.
        dtTable.Rows(r).Item("rowguid") = Me.rowguid
        dtTable.Rows(r).Item("tipo") = Me.tipo
        dtTable.Rows(r).Item("password") = Me.password

        dtTable.Rows(r).Item("utente") = Me.utente
        dtTable.Rows(r).Item("nome") = Me.nome
        dtTable.Rows(r).Item("codice_fiscale") = Me.codice_fiscale
        dtTable.Rows(r).Item("data_rilascio_password") = Me.data_rilascio_password

        dtTable.Rows(r).Item("abilitato") = Me.abilitato
        dtTable.Rows(r).Item("replica") = Me.replica
        dtTable.Rows(r).Item("utente_master") = Me.utente_master
        dtTable.Rows(r).Item("guardia_medica") = Me.guardia_medica
        dtTable.Rows(r).Item("segretaria") = Me.segretaria

        dtTable.Rows(r).Item("ultimo_accesso") = Me.ultimo_accesso

        dtTable.Rows(r).Item("abi0") = Me.abi0
        dtTable.Rows(r).Item("abi1") = Me.abi1
        dtTable.Rows(r).Item("abi2") = Me.abi2
        dtTable.Rows(r).Item("abi3") = Me.abi3
        dtTable.Rows(r).Item("abi4") = Me.abi4
        dtTable.Rows(r).Item("abi5") = Me.abi5
        dtTable.Rows(r).Item("abi6") = Me.abi6
        dtTable.Rows(r).Item("abi7") = Me.abi7
        dtTable.Rows(r).Item("abi8") = Me.abi8
        dtTable.Rows(r).Item("abi9") = Me.abi9

        dtTable.Rows(r).Item("abi10") = Me.abi10
        dtTable.Rows(r).Item("abi11") = Me.abi11
        dtTable.Rows(r).Item("abi12") = Me.abi12
        dtTable.Rows(r).Item("abi13") = Me.abi13
        dtTable.Rows(r).Item("abi14") = Me.abi14
        dtTable.Rows(r).Item("abi15") = Me.abi15
        dtTable.Rows(r).Item("abi16") = Me.abi16
        dtTable.Rows(r).Item("abi17") = Me.abi17
        dtTable.Rows(r).Item("abi18") = Me.abi18
        dtTable.Rows(r).Item("abi19") = Me.abi19

        dtTable.Rows(r).Item("abi20") = Me.abi20
        dtTable.Rows(r).Item("abi21") = Me.abi21
        dtTable.Rows(r).Item("abi22") = Me.abi22
        dtTable.Rows(r).Item("abi23") = Me.abi23
        dtTable.Rows(r).Item("abi24") = Me.abi24
        dtTable.Rows(r).Item("abi25") = Me.abi25
        dtTable.Rows(r).Item("abi26") = Me.abi26
        dtTable.Rows(r).Item("abi27") = Me.abi27
        dtTable.Rows(r).Item("abi28") = Me.abi28
        dtTable.Rows(r).Item("abi29") = Me.abi29

        dtTable.Rows(r).Item("abi30") = Me.abi30
        dtTable.Rows(r).Item("abi31") = Me.abi31
        dtTable.Rows(r).Item("abi32") = Me.abi32
        dtTable.Rows(r).Item("abi33") = Me.abi33
        dtTable.Rows(r).Item("abi34") = Me.abi34
        dtTable.Rows(r).Item("abi35") = Me.abi35

        dtTable.Rows(r).Item("abi36") = Me.abi36
        dtTable.Rows(r).Item("abi37") = Me.abi37
        dtTable.Rows(r).Item("abi38") = Me.abi38
        dtTable.Rows(r).Item("abi39") = Me.abi39

        dtTable.Rows(r).Item("abi40") = Me.abi40
        dtTable.Rows(r).Item("abi41") = Me.abi41
        dtTable.Rows(r).Item("abi42") = Me.abi42
        dtTable.Rows(r).Item("abi43") = Me.abi43
        dtTable.Rows(r).Item("abi44") = Me.abi44
        dtTable.Rows(r).Item("abi45") = Me.abi45
        dtTable.Rows(r).Item("abi46") = Me.abi46
        dtTable.Rows(r).Item("abi47") = Me.abi47
        dtTable.Rows(r).Item("abi48") = Me.abi48
        dtTable.Rows(r).Item("abi49") = Me.abi49

        dtTable.Rows(r).Item("inserimento_data") = Me.inserimento_data
        ' The DataSet gets the current time while the aggiornamento_data property stays unchanged.
        dtTable.Rows(r).Item("aggiornamento_data") = Now
        dtTable.Rows(r).Item("inserimento_medico") = Me.inserimento_medico
        dtTable.Rows(r).Item("aggiornamento_medico") = Me.aggiornamento_medico
        dtTable.Rows(r).Item("ultima_sincronizzazione") = Me.ultima_sincronizzazione

        Return "OK"

    End Function

    ''' <summary>
    ''' Offline counterpart of Load_Record: finds the first row of Ds.Tables(0) whose utente equals
    ''' nomeutente and copies its columns. It does no decode, role inference, password repair or
    ''' database write. The result is "NF" for an empty table or no match.
    ''' </summary>
    Function Load_Record_Disconnesso(ByVal Ds As System.Data.DataSet, ByVal nomeutente As String) As String

        Dim dtTable As System.Data.DataTable

        dtTable = Ds.Tables(0)

        If dtTable.Rows.Count > 0 Then

            Dim found As Boolean = False
            Dim r As Integer = 0
            For r = 0 To dtTable.Rows.Count - 1
                If dtTable.Rows(r).Item("utente") = nomeutente Then
                    found = True
                    Exit For
                End If
            Next
            If Not found Then Return "NF"

            ' Assigned straight from the cell, so a DBNull rowguid here fails the conversion.
            Me.rowguid = dtTable.Rows(r).Item("rowguid")
            ' Concatenating with "" turns a DBNull cell into an empty string instead of throwing.
            Me.tipo = dtTable.Rows(r).Item("tipo") & ""
            Me.password = dtTable.Rows(r).Item("password") & ""

            Me.utente = dtTable.Rows(r).Item("utente") & ""
            Me.nome = dtTable.Rows(r).Item("nome") & ""
            Me.codice_fiscale = dtTable.Rows(r).Item("codice_fiscale") & ""
            Me.data_rilascio_password = getDateTimeValue(dtTable.Rows(r).Item("data_rilascio_password"))

            Me.abilitato = dtTable.Rows(r).Item("abilitato") & ""
            Me.replica = dtTable.Rows(r).Item("replica") & ""
            Me.utente_master = dtTable.Rows(r).Item("utente_master") & ""
            Me.guardia_medica = dtTable.Rows(r).Item("guardia_medica") & ""
            Me.segretaria = dtTable.Rows(r).Item("segretaria") & ""

            Me.ultimo_accesso = getDateTimeValue(dtTable.Rows(r).Item("ultimo_accesso"))

            Me.abi0 = dtTable.Rows(r).Item("abi0") & ""
            Me.abi1 = dtTable.Rows(r).Item("abi1") & ""
            Me.abi2 = dtTable.Rows(r).Item("abi2") & ""
            Me.abi3 = dtTable.Rows(r).Item("abi3") & ""
            Me.abi4 = dtTable.Rows(r).Item("abi4") & ""
            Me.abi5 = dtTable.Rows(r).Item("abi5") & ""
            Me.abi6 = dtTable.Rows(r).Item("abi6") & ""
            Me.abi7 = dtTable.Rows(r).Item("abi7") & ""
            Me.abi8 = dtTable.Rows(r).Item("abi8") & ""
            Me.abi9 = dtTable.Rows(r).Item("abi9") & ""

            Me.abi10 = dtTable.Rows(r).Item("abi10") & ""
            Me.abi11 = dtTable.Rows(r).Item("abi11") & ""
            Me.abi12 = dtTable.Rows(r).Item("abi12") & ""
            Me.abi13 = dtTable.Rows(r).Item("abi13") & ""
            Me.abi14 = dtTable.Rows(r).Item("abi14") & ""
            Me.abi15 = dtTable.Rows(r).Item("abi15") & ""
            Me.abi16 = dtTable.Rows(r).Item("abi16") & ""
            Me.abi17 = dtTable.Rows(r).Item("abi17") & ""
            Me.abi18 = dtTable.Rows(r).Item("abi18") & ""
            Me.abi19 = dtTable.Rows(r).Item("abi19") & ""

            Me.abi20 = dtTable.Rows(r).Item("abi20") & ""
            Me.abi21 = dtTable.Rows(r).Item("abi21") & ""
            Me.abi22 = dtTable.Rows(r).Item("abi22") & ""
            Me.abi23 = dtTable.Rows(r).Item("abi23") & ""
            Me.abi24 = dtTable.Rows(r).Item("abi24") & ""
            Me.abi25 = dtTable.Rows(r).Item("abi25") & ""
            Me.abi26 = dtTable.Rows(r).Item("abi26") & ""
            Me.abi27 = dtTable.Rows(r).Item("abi27") & ""
            Me.abi28 = dtTable.Rows(r).Item("abi28") & ""
            Me.abi29 = dtTable.Rows(r).Item("abi29") & ""

            Me.abi30 = dtTable.Rows(r).Item("abi30") & ""
            Me.abi31 = dtTable.Rows(r).Item("abi31") & ""
            Me.abi32 = dtTable.Rows(r).Item("abi32") & ""
            Me.abi33 = dtTable.Rows(r).Item("abi33") & ""
            Me.abi34 = dtTable.Rows(r).Item("abi34") & ""
            Me.abi35 = dtTable.Rows(r).Item("abi35") & ""

            Me.abi36 = dtTable.Rows(r).Item("abi36") & ""
            Me.abi37 = dtTable.Rows(r).Item("abi37") & ""
            Me.abi38 = dtTable.Rows(r).Item("abi38") & ""
            Me.abi39 = dtTable.Rows(r).Item("abi39") & ""

            Me.abi40 = dtTable.Rows(r).Item("abi40") & ""
            Me.abi41 = dtTable.Rows(r).Item("abi41") & ""
            Me.abi42 = dtTable.Rows(r).Item("abi42") & ""
            Me.abi43 = dtTable.Rows(r).Item("abi43") & ""
            Me.abi44 = dtTable.Rows(r).Item("abi44") & ""
            Me.abi45 = dtTable.Rows(r).Item("abi45") & ""
            Me.abi46 = dtTable.Rows(r).Item("abi46") & ""
            Me.abi47 = dtTable.Rows(r).Item("abi47") & ""
            Me.abi48 = dtTable.Rows(r).Item("abi48") & ""
            Me.abi49 = dtTable.Rows(r).Item("abi49") & ""

            Me.inserimento_data = getDateTimeValue(dtTable.Rows(r).Item("inserimento_data"))
            Me.aggiornamento_data = getDateTimeValue(dtTable.Rows(r).Item("aggiornamento_data"))
            Me.inserimento_medico = dtTable.Rows(r).Item("inserimento_medico") & ""
            Me.aggiornamento_medico = dtTable.Rows(r).Item("aggiornamento_medico") & ""

            Me.ultima_sincronizzazione = getDateTimeValue(dtTable.Rows(r).Item("ultima_sincronizzazione"))

            rc = "OK"

        Else
            rc = "NF"
        End If
        Return rc

    End Function

    ''' <summary>
    ''' Builds an XSD for a DataSet with one table named after TableName, with every column
    ''' optional. DisconnectDataSet reads it to make the offline table used by
    ''' Load_Record_Disconnesso and Update_Disconnesso.
    ''' </summary>
    Shared Function Schema() As String

        Dim str As String
        str = ""
        str &= "<?xml version=""1.0"" standalone=""yes""?>"

        str &= "<xs:schema id=""NewDataSet"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">"
        str &= "<xs:element name=""NewDataSet"" msdata:IsDataSet=""true"" msdata:UseCurrentLocale=""true"">"
        str &= "<xs:complexType>"
        str &= "<xs:choice minOccurs=""0"" maxOccurs=""unbounded"">"
        str &= "<xs:element name=""" & TableName & """>"
        str &= "<xs:complexType>"
        str &= "<xs:sequence>"
        str &= "<xs:element name=""rowguid"" msdata:DataType=""System.Guid, mscorlib, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""utente"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""password"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""password_salt"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""nome"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""codice_fiscale"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""data_rilascio_password"" type=""xs:dateTime"" minOccurs=""0"" />"
        str &= "<xs:element name=""mesi_scadenza"" type=""xs:int"" minOccurs=""0"" />"
        str &= "<xs:element name=""abilitato"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""utente_master"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""ultimo_accesso"" type=""xs:dateTime"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi0"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi1"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi2"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi3"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi4"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi5"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi6"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi7"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi8"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi9"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi10"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi11"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi12"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi13"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi14"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi15"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi16"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi17"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi18"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi19"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi20"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi21"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi22"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi23"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi24"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi25"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi26"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi27"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi28"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi29"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi30"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi31"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi32"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi33"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi34"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi35"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi36"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi37"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi38"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi39"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""inserimento_data"" type=""xs:dateTime"" minOccurs=""0"" />"
        str &= "<xs:element name=""inserimento_medico"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""aggiornamento_data"" type=""xs:dateTime"" minOccurs=""0"" />"
        str &= "<xs:element name=""aggiornamento_medico"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""tipo"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""replica"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi40"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi41"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi42"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi43"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi44"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi45"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi46"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi47"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi48"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""abi49"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""ultima_sincronizzazione"" type=""xs:dateTime"" minOccurs=""0"" />"
        str &= "<xs:element name=""guardia_medica"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""segretaria"" type=""xs:string"" minOccurs=""0"" />"
        str &= "<xs:element name=""token_postazione"" type=""xs:string"" minOccurs=""0"" />"
        str &= "</xs:sequence>"
        str &= "</xs:complexType>"
        str &= "</xs:element>"
        str &= "</xs:choice>"
        str &= "</xs:complexType>"
        str &= "</xs:element>"
        str &= "</xs:schema>"


        Return str

    End Function

    ''' <summary>
    ''' Returns an empty DataSet whose only table comes from Schema, so Tables(0) is the table the
    ''' offline methods search.
    ''' </summary>
    Shared Function DisconnectDataSet() As System.Data.DataSet
        Dim r As StringReader
        r = New StringReader(Schema)
        Dim d As New System.Data.DataSet
        d.ReadXmlSchema(r)
        Return d
    End Function

    ''' <summary>
    ''' Adapter for INetRecord.InsertNet. It is named differently to avoid clashing with the public
    ''' InsertNet.
    ''' </summary>
    Public Function iInsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB)
    End Function

    ''' <summary>
    ''' Adapter for INetRecord.UpdateNet. The explicit False selects the two-argument overload,
    ''' which builds and runs the upsert.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False)
    End Function

End Class

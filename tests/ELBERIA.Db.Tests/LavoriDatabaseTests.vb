' Un test per ciascun lavoro sul database di ELBERIA (ELB-1 ... ELB-8, ELB-10), attraverso le classi
' Data_Global, SQL e Record_* contro il sostituto di SQL Server; ogni risultato e' riletto dal database.
Public Class LavoriDatabaseTests
    Implements IClassFixture(Of ArchivioFixture)

    ''' <summary>
    ''' xUnit builds one ArchivioFixture for the whole class and passes it to each test instance, so
    ''' every test shares the same open archives, the patients inserted by other tests and the user
    ''' created when the fixture started.
    ''' </summary>
    Private ReadOnly fx As ArchivioFixture

    Public Sub New(fixture As ArchivioFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' Inserts a patient who differs from the others only by the fiscal code given. A failed insert
    ''' stops the calling test here, because the assertion runs before the record is returned.
    ''' </summary>
    Private Function NuovoPaziente(codice_fiscale As String) As Record_Assistito_Anagrafica
        Dim p As New Record_Assistito_Anagrafica
        p.cognome = "ROSSI"
        p.nome = "MARIO"
        p.codice_fiscale = codice_fiscale
        p.nascita_data = New Date(1970, 1, 1)
        ' Record methods report through a status string rather than exceptions: "OK" on success
        ' and, on reads, "NF" when no row matches.
        Assert.Equal("OK", p.Insert(GB.MyDB))
        Return p
    End Function

    <Fact>
    Public Sub ELB1_ELB2_apre_i_due_archivi_gia_alla_versione_corrente()
        ' Aperto is true only if both archives opened; AndAlso means the tables archive is not
        ' attempted once the patients archive fails.
        Assert.True(fx.Aperto)
        Assert.True(GB.MyDB.isAssistiti)
        Assert.True(GB.MyTB.isProntuario)
        ' The versions read at opening must equal the program's release constants, so opening
        ' leaves neither archive behind the current release.
        Assert.Equal(Release_DB_Assistiti, GB.MyDB.Config.versione)
        Assert.Equal(Release_DB_Prontuario, GB.MyTB.Config.versione)
        ' readConfig ha generato e salvato le chiavi dell'archivio: rilette dal database coincidono
        Dim cfg As New Record_Config("")
        ' Re-reading config row "1" from the database, apart from the in-memory Config, proves the
        ' key was stored and not only generated in memory; the NotEqual check makes sure a key
        ' exists at all.
        Assert.Equal("OK", cfg.Read("1", GB.MyDB))
        Assert.NotEqual("", cfg.hasc1)
        Assert.Equal(GB.MyDB.Config.hasc1, cfg.hasc1)
    End Sub

    <Fact>
    Public Sub ELB3_paziente_cercato_inserito_aggiornato_eliminato_con_i_figli()
        Dim p = NuovoPaziente("BNCLGU80A01A944X")
        ' Insert writes the generated codice back into the record, so it is positive afterwards.
        Assert.True(p.codice > 0)
        Dim trovato As New Record_Assistito_Anagrafica
        ' Search is given only the fiscal code, with the other four criteria empty, and must land
        ' on the same id_assistito as the inserted row.
        Assert.Equal("OK", trovato.Search("BNCLGU80A01A944X", "", "", "", "", GB.MyDB))
        Assert.Equal(p.id_assistito, trovato.id_assistito)
        trovato.residenza_comune = "BOLOGNA"
        Assert.Equal("OK", trovato.Update(GB.MyDB))
        Dim riletto As New Record_Assistito_Anagrafica
        Assert.Equal("OK", riletto.Read(p.id_assistito, GB.MyDB))
        Assert.Equal("BOLOGNA", riletto.residenza_comune)
        ' Update must leave codice unchanged.
        Assert.Equal(p.codice, riletto.codice)

        ' A child row points to its patient through the patient's rowguid in codice, not through
        ' id_assistito.
        Dim allergia As New Record_Allergie With {.codice = riletto.rowguid, .descrizione = "LATTICE"}
        Assert.Equal("OK", allergia.Insert(GB.MyDB))
        ' Deleting the patient must also remove the children, so the allergy inserted above is
        ' expected to be gone as well.
        Assert.Equal("OK", Record_Assistito_Anagrafica.EliminaPaziente(riletto, GB.MyDB, "AUT"))
        Assert.Equal("NF", New Record_Assistito_Anagrafica().Read(p.id_assistito, GB.MyDB))
        Assert.Equal("NF", New Record_Allergie().ReadByGuid(allergia.rowguid, GB.MyDB))
        ' The deletion log is queried with a raw SqlCommand on the archive's connection, bypassing
        ' the record classes, and must name the child's table against its rowguid.
        Dim cmd As New SqlClient.SqlCommand("SELECT tabella FROM seltaren_cancellazioni WHERE rowguid_cancellato = @g", GB.MyDB.Db)
        cmd.Parameters.AddWithValue("@g", allergia.rowguid)
        Assert.Equal("seltaren_allergie", cmd.ExecuteScalar())
    End Sub

    <Fact>
    Public Sub ELB4_due_tipi_di_scheda_clinica()
        Dim p = NuovoPaziente("VRDGPP75B02F205Z")
        ' A leap-day start date checks that the date survives the round trip unchanged.
        Dim allergia As New Record_Allergie With {.codice = p.rowguid, .descrizione = "PENICILLINA", .data_inizio = New Date(2020, 2, 29)}
        Assert.Equal("OK", allergia.Insert(GB.MyDB))
        Dim diario As New Record_Diario With {.codice = p.rowguid, .documento_rtf = "Controllo pressione"}
        Assert.Equal("OK", diario.Insert(GB.MyDB, "5000"))
        Dim a As New Record_Allergie
        Assert.Equal("OK", a.ReadByGuid(allergia.rowguid, GB.MyDB))
        Assert.Equal("PENICILLINA", a.descrizione)
        Assert.Equal(New Date(2020, 2, 29), a.data_inizio)
        Assert.Equal(p.rowguid, a.codice)
        Dim d As New Record_Diario
        Assert.Equal("OK", d.ReadByGuid(diario.rowguid, GB.MyDB))
        Assert.Equal("Controllo pressione", d.documento_rtf)
        ' una fattura con una riga
        Dim fattura As New Record_Fattura(GB.MyDB) With {.codice = p.rowguid, .intestazione = "VERDI GIUSEPPE"}
        Assert.Equal("OK", fattura.Insert(GB.MyDB))
        ' An invoice line keys to its invoice through codice = the invoice rowguid, one level
        ' below the patient.
        Dim riga As New Record_Fattura_Dettaglio With {.codice = fattura.rowguid, .prestazione = "CERTIFICATO", .tariffa = 50.5, .soggetta_iva = "S", .aliquota_iva = 22}
        Assert.Equal("OK", riga.Insert(GB.MyDB))
        Dim f As New Record_Fattura(GB.MyDB)
        Assert.Equal("OK", f.ReadByGuid(fattura.rowguid, GB.MyDB))
        Assert.Equal("VERDI GIUSEPPE", f.intestazione)
        Dim r As New Record_Fattura_Dettaglio
        Assert.Equal("OK", r.ReadByGuid(riga.rowguid, GB.MyDB))
        Assert.Equal(fattura.rowguid, r.codice)
        Assert.Equal("CERTIFICATO", r.prestazione)
        ' 50.5 and 22 compare exactly, so price and VAT rate come back as the same Double values.
        Assert.Equal(50.5, r.tariffa)
        Assert.Equal("S", r.soggetta_iva)
        Assert.Equal(22.0, r.aliquota_iva)
        ' un appuntamento spostato a un altro giorno si ritrova con la sua nuova chiave
        Dim agenda As New Record_Agenda With {.data = New Date(2024, 5, 6), .ora_inizio = 9, .ora_fine = 10, .appuntamento = "CONTROLLO"}
        Assert.Equal("OK", agenda.Insert(GB.MyDB))
        agenda.data = New Date(2024, 5, 7)
        Assert.Equal("OK", agenda.Update(GB.MyDB))
        Dim spostato As New Record_Agenda
        ' The moved appointment is read back by the rowguid it had before Update, and its date
        ' must be the new day.
        Assert.Equal("OK", spostato.ReadByGuid(agenda.rowguid, GB.MyDB))
        Assert.Equal(New Date(2024, 5, 7), spostato.data)
        ' la prima vaccinazione della campagna si ritrova per paziente quando il codice record non c'e'
        Dim vaccino As New Record_Immunizzazione With {.codice = p.rowguid, .categoria = "10", .campagna_vaccinale = "2024", .data_ultima = New Date(2024, 10, 15)}
        Assert.Equal("OK", vaccino.Insert(GB.MyDB))
        Dim prima As New Record_Immunizzazione
        ' The search passes category "16" while the vaccine was stored with "10", and the date as
        ' yyyyMMdd text; the lookup still returns the inserted row, so patient and campaign alone
        ' are enough here.
        Assert.Equal("OK", prima.CercaRecordSOLE("SOLE-1", p.rowguid, "20241015", "16", "2024", GB.MyDB))
        Assert.Equal(vaccino.rowguid, prima.rowguid)
    End Sub

    <Fact>
    Public Sub ELB5_ricetta_con_i_farmaci_e_un_esenzione()
        Dim p = NuovoPaziente("GLLMRA60C03H501K")
        Dim esenzione As New Record_Esenzione With {.codice = p.rowguid, .esenzione = "013", .codice_ssn = "013", .scadenza = New Date(2030, 12, 31), .valida = True}
        Assert.Equal("OK", esenzione.Insert(GB.MyDB))
        ' il catalogo delle esenzioni rende applicabile l'esenzione del paziente
        Dim catalogo As New Record_tab_esenzioni With {.nome = "DIABETE MELLITO", .ssn = "013"}
        ' The catalogue entry and the patient's exemption share ssn "013"; that shared code is
        ' what makes the exemption applicable.
        Assert.Equal("OK", catalogo.Insert(GB.MyDB))
        ' The applicable exemptions are keyed by ssn code and must hold exactly that one key,
        ' leaving nothing in the not-valid list.
        Assert.Equal({"013"}, p.esenzioni_applicabili.Keys.ToArray())
        Assert.Empty(p.esenzioni_non_valide)
        Dim ricetta As New Record_Ricette With {.codice = p.rowguid, .data = Today, .esenzione_numero_patologia = "013"}
        Assert.Equal("OK", ricetta.Insert(GB.MyDB))
        For i As Integer = 1 To 2
            Dim f As New Record_Ricette_Dettaglio With {.id = ricetta.rowguid, .codice = p.rowguid, .progressivo = i, .pezzi = i, .nome = "FARMACO " & i}
            If i = 1 Then f.nota_non_sostituibile = "INTOLLERANZA AL LATTOSIO"
            Assert.Equal("OK", f.Insert(GB.MyDB))
        Next
        ' la nota libera di non sostituibilita' torna dopo le quattro codificate
        Dim note = Tab_Motivazioni_Non_Sostituibilita.note_non_sostituibilita(p.rowguid, GB)
        ' Rows 0 to 3 hold the four coded reasons, so index 4, the fifth row, is the first free
        ' note.
        Assert.Equal("INTOLLERANZA AL LATTOSIO", note.Rows(4)("nota_non_sostituibile"))
        Dim farmaci = Record_Ricette.listaFarmaciPrescrizione(ricetta.rowguid, GB.MyDB)
        ' The names are sorted before comparing, so the check does not depend on the order of the
        ' returned dictionary.
        Assert.Equal({"FARMACO 1", "FARMACO 2"}, farmaci.Values.Select(Function(f) f.nome).OrderBy(Function(n) n).ToArray())
        Dim esenzioni = Record_Esenzione.get_lista_esenzioni_paziente(p.rowguid, GB.MyDB)
        ' Single also fails if the patient has more than one exemption.
        Assert.Equal(New Date(2030, 12, 31), esenzioni.Values.Single().scadenza)
        ' la ricetta si cancella con le sue righe
        Assert.Equal("OK", ricetta.DeletePrescrizione(GB.MyDB))
        ' After DeletePrescrizione, the detail lines of that prescription must no longer be found.
        Assert.Empty(Record_Ricette.listaFarmaciPrescrizione(ricetta.rowguid, GB.MyDB))
    End Sub

    <Fact>
    Public Sub ELB6_esiti_di_laboratorio_letti_e_cancellati_per_data()
        Dim p = NuovoPaziente("NREFNC55D04L219P")
        Dim richiesta As Guid = Guid.NewGuid
        ' Three timestamps around a day boundary: mid-morning, the last second of that day, and
        ' midnight of the next day.
        Dim giorni() As Date = {New Date(2024, 3, 5, 9, 30, 0), New Date(2024, 3, 5, 23, 59, 59), New Date(2024, 3, 6, 0, 0, 0)}
        Dim esiti As New List(Of Record_Esami_Esiti)
        For i As Integer = 0 To giorni.Length - 1
            ' All three results share one request id; progressivo is i+1 (1, 2, 3) and esito is
            ' 90+i ("90", "91", "92").
            Dim e As New Record_Esami_Esiti With {.codice = p.rowguid, .id = richiesta, .progressivo = i + 1, .data = giorni(i), .tipo = "LA", .nome = "GLICEMIA", .esito = (90 + i).ToString}
            Assert.Equal("OK", e.Insert(GB.MyDB))
            esiti.Add(e)
        Next
        Dim letto As New Record_Esami_Esiti
        ' Request plus progressivo 2 selects the second row, i = 1, so esito "91" and the 23:59:59
        ' timestamp.
        Assert.Equal("OK", letto.ReadByIdProgressivo(richiesta, 2, GB.MyDB))
        Assert.Equal("91", letto.esito)
        Assert.Equal(giorni(1), letto.data)
        ' solo gli esiti del 5 marzo, fino all'ultimo secondo del giorno
        Assert.Equal("OK", Record_Esami_Esiti.cancellaEsitiPerDataRange(New Date(2024, 3, 5), New Date(2024, 3, 5), p.rowguid, "LA", GB))
        Assert.Equal("NF", New Record_Esami_Esiti().ReadByGuid(esiti(0).rowguid, GB.MyDB))
        Assert.Equal("NF", New Record_Esami_Esiti().ReadByGuid(esiti(1).rowguid, GB.MyDB))
        Assert.Equal("OK", New Record_Esami_Esiti().ReadByGuid(esiti(2).rowguid, GB.MyDB))
    End Sub

    <Fact>
    Public Sub ELB7_ricerca_nel_prontuario()
        ' insert_with_binaries takes the table, the column names and the values as parallel
        ' arrays. The second row omits numero_massi_pezzi and is stored inactive ("N").
        Assert.Equal("OK", GB.MyTB.insert_with_binaries("frm_tab17", New String() {"rowguid", "codice", "descrizione", "elemento_attivo", "numero_massi_pezzi"}, New Object() {Guid.NewGuid, "DP", "DISTRIBUZIONE PER CONTO", "S", 3}))
        Assert.Equal("OK", GB.MyTB.insert_with_binaries("frm_tab17", New String() {"rowguid", "codice", "descrizione", "elemento_attivo"}, New Object() {Guid.NewGuid, "XX", "NON ATTIVO", "N"}))
        Dim r As New frm_tab17_prescrivibilita
        ' ReadByCodice turns elemento_attivo "S" into attivo = True and fills numero_massimo_pezzi
        ' from the column spelled numero_massi_pezzi.
        Assert.Equal("OK", r.ReadByCodice("DP", GB.MyTB))
        Assert.Equal("DISTRIBUZIONE PER CONTO", r.descrizione)
        Assert.True(r.attivo)
        Assert.Equal(3, r.numero_massimo_pezzi)
        ' The list is keyed by code and holds only active entries: "DP" is in it, "XX" is not.
        Dim attivi = frm_tab17_prescrivibilita.ElencoCodiciPrescrivibilita()
        Assert.True(attivi.ContainsKey("DP"))
        Assert.False(attivi.ContainsKey("XX"))
        ' un prodotto scritto e aggiornato con Record_Prontuario
        Dim prodotto As New Record_Prontuario With {.codice_prodotto = "034567890", .descrizione = "PRODOTTO DI PROVA", .prezzo_1_in_euro = 3.1}
        Assert.Equal("OK", prodotto.Insert(GB.MyTB))
        prodotto.prezzo_1_in_euro = 3.75
        prodotto.classe_1 = "A"
        ' Update must persist both the new price and the newly set class.
        Assert.Equal("OK", prodotto.Update(GB.MyTB))
        Dim letto As New Record_Prontuario
        Assert.Equal("OK", letto.ReadByGuid(prodotto.rowguid, GB.MyTB))
        Assert.Equal("PRODOTTO DI PROVA", letto.descrizione)
        Assert.Equal(3.75, letto.prezzo_1_in_euro)
        Assert.Equal("A", letto.classe_1)
    End Sub

    <Fact>
    Public Sub ELB8_utente_con_livello_di_abilitazione()
        ' The fixture's createDefaultUser returned TriState.True, because the archive started with
        ' no users.
        Assert.Equal(TriState.True, fx.UtenteIniziale)
        Dim titolare As New Record_Utenti
        Assert.Equal("OK", titolare.ReadByNomeUtente(GB.obj_Titolare.Codice_Utente, GB.MyDB))
        Assert.True(titolare.is_db_owner(GB.MyDB))
        ' Abilitazione_Completa grants every area; abi16 is then overwritten with the text "nessun
        ' accesso" before Insert.
        Dim u As New Record_Utenti With {.utente = "infermiera", .nome = "ANNA", .cognome = "NERI", .utente_master = "N"}
        u.tipoUtente = Record_Utenti.enTipoUtente.Personale_di_studio
        u.Abilitazione_Completa()
        u.abi16 = "nessun accesso"
        Assert.Equal("OK", u.Insert(GB.MyDB))
        Dim letto As New Record_Utenti
        ' The name is searched in upper case although it was inserted in lower case, and the user
        ' is still found.
        Assert.Equal("OK", letto.ReadByNomeUtente("INFERMIERA", GB.MyDB))
        Assert.Equal(Record_Utenti.enTipoUtente.Personale_di_studio, letto.tipoUtente)
        ' The text put in abi16 comes back as the nessun_accesso level for laboratory results,
        ' while personal data keeps the full level set by Abilitazione_Completa.
        Assert.Equal(Record_Utenti.enLivelloAbilitazioneUtente.nessun_accesso, letto.LivelloAbilitazione(DbObj.Esiti_Esami_Laboratorio))
        Assert.True(letto.LivelloAbilitazione_Completo(DbObj.Dati_Anagrafici))
    End Sub

    <Fact>
    Public Sub ELB10_database_tabelle_e_archivio_principale()
        Dim dbs As myDataView = Nothing
        ' sp_databases fills the view passed by reference; the two names must come back in exactly
        ' this order.
        Assert.Equal("OK", GB.MyTB.sp_databases(dbs))
        Assert.Equal({"assistiti", "prontuario"}, Enumerable.Range(0, dbs.Count).Select(Function(i) dbs.getStringValue(i, "DATABASE_NAME")).ToArray())
        Dim tabelle As myDataView = Nothing
        ' A clone is used to list the tables of another database and is closed afterwards, so the
        ' shared connection used by the other tests is left as it was.
        Dim mydb As SQL = GB.MyDB.clone()
        Assert.Equal("OK", mydb.sp_tables(tabelle, "prontuario"))
        Assert.Contains("frm_fildb", Enumerable.Range(0, tabelle.Count).Select(Function(i) tabelle.getStringValue(i, "TABLE_NAME")))
        mydb.close()
        ' l'archivio diventa principale solo se appartiene al titolare (registrato da createDefaultUser)
        Assert.Equal("OK", GB.MyDB.setAsMasterDB())
        Assert.True(GB.MyDB.isMasterDB)
        Assert.False(GB.MyTB.isMasterDB)
    End Sub

    <Fact>
    Public Sub Un_errore_del_server_torna_come_testo_con_il_numero_di_SQL_Server()
        ' A server error comes back as text holding SQL Server's error number, 208 for an object
        ' that does not exist, instead of being thrown.
        Dim rc As String = GB.MyDB.ExecCommand("UPDATE tabella_inesistente SET x = 1")
        Assert.Contains("SQLError: 208", rc)
        ' la connessione resta usabile
        Dim dt As DataTable = Nothing
        ' A query on the same connection right after the error must still succeed.
        Assert.Equal("OK", GB.MyDB.GetDataTable(dt, "SELECT versione FROM seltaren_config WHERE codice = 1"))
        Assert.Equal(112, CInt(dt.Rows(0)(0)))
    End Sub

End Class

' Esempio dei lavori sul database di ELBERIA (ELB-1 ... ELB-8, ELB-10) contro il sostituto di SQL Server.
' Il file di connessione e' quello indicato dal registro (HKLM\SOFTWARE\VALVIVEX\JALNENOR\Config\current_connection);
' ogni lavoro stampa il risultato riletto dal database.
Module Program

    ''' <summary>
    ''' The jobs run in a fixed order. GB is created, initialised and given a holder before any
    ''' archive opens. The patient read back in the first ELB-3 steps supplies the rowguid that the
    ''' later clinical records use as their parent key, so those steps must come first.
    ''' </summary>
    Sub Main()
        [Global].GB = New Data_Global
        [Global].GB.Init()
        [Global].GB.obj_Titolare = New Data_Titolare
        ' GetValue returns the default "" when only the value is missing, but Nothing when the key
        ' itself is absent; either reaches the open calls below unchanged.
        Dim file_connessione As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VALVIVEX\JALNENOR\Config\", "current_connection", "")
        Console.WriteLine("file di connessione: " & file_connessione)

        ' ELB-1 / ELB-2: apertura dei due archivi, gia' alla versione corrente (nessun aggiornamento)
        Dim ok As Boolean = GB.apri_connessione_pazienti(file_connessione, GB) AndAlso GB.apri_connessione_tabelle(file_connessione, GB)
        Console.WriteLine("ELB-1 apertura: " & ok & "; pazienti versione " & GB.MyDB.Config.versione & ", prontuario versione " & GB.MyTB.Config.versione & " (isAssistiti " & GB.MyDB.isAssistiti & ", isProntuario " & GB.MyTB.isProntuario & ")")
        ' ok is True only when both archives opened. With AndAlso, the table archive is not even
        ' tried when the patient archive fails, and the process then ends with exit code 1.
        If Not ok Then Environment.Exit(1)

        ' ELB-3: paziente inserito, cercato, aggiornato, eliminato con i figli
        Dim paziente As New Record_Assistito_Anagrafica
        paziente.cognome = "ROSSI"
        paziente.nome = "MARIO"
        paziente.codice_fiscale = "RSSMRA70A01H501U"
        paziente.nascita_data = New Date(1970, 1, 1)
        ' codice is read after Insert has run, because the concatenation is evaluated left to
        ' right, so it shows whatever Insert left in it.
        Console.WriteLine("ELB-3 inserimento: " & paziente.Insert(GB.MyDB) & " codice " & paziente.codice)
        Dim trovato As New Record_Assistito_Anagrafica
        Console.WriteLine("ELB-3 ricerca per codice fiscale: " & trovato.Search("RSSMRA70A01H501U", "", "", "", "", GB.MyDB) & " -> " & trovato.cognome_e_nome & " nato il " & trovato.nascita_data.ToString("dd/MM/yyyy"))
        trovato.residenza_comune = "BOLOGNA"
        ' Update runs on the object filled by Search rather than on paziente, with only
        ' residenza_comune changed in memory.
        Console.WriteLine("ELB-3 aggiornamento: " & trovato.Update(GB.MyDB))
        Dim riletto As New Record_Assistito_Anagrafica
        ' A fresh object is read by id_assistito, so the residence printed comes from the database
        ' and not from trovato.
        riletto.Read(trovato.id_assistito, GB.MyDB)
        Console.WriteLine("ELB-3 riletto: " & riletto.rc & " residenza " & riletto.residenza_comune)

        ' ELB-4: due tipi di scheda clinica (allergia, diario) e una fattura con una riga
        Dim allergia As New Record_Allergie
        ' Allergy, diary, invoice, exemption, prescription, drug line and lab result all carry
        ' riletto.rowguid in codice to point at the patient.
        allergia.codice = riletto.rowguid
        allergia.descrizione = "PENICILLINA"
        Console.WriteLine("ELB-4 allergia: " & allergia.Insert(GB.MyDB))
        Dim diario As New Record_Diario
        diario.codice = riletto.rowguid
        diario.documento_rtf = "Visita di controllo"
        Console.WriteLine("ELB-4 diario: " & diario.Insert(GB.MyDB, "5000"))
        Dim allergia2 As New Record_Allergie
        allergia2.ReadByGuid(allergia.rowguid, GB.MyDB)
        Dim diario2 As New Record_Diario
        diario2.ReadByGuid(diario.rowguid, GB.MyDB)
        Console.WriteLine("ELB-4 rilette: allergia " & allergia2.rc & " " & allergia2.descrizione & "; diario " & diario2.rc & " " & diario2.documento_rtf)
        Dim fattura As New Record_Fattura(GB.MyDB)
        fattura.codice = riletto.rowguid
        fattura.intestazione = "ROSSI MARIO"
        fattura.totale_fattura = 80
        Console.WriteLine("ELB-4 fattura: " & fattura.Insert(GB.MyDB) & " numero " & fattura.numero & "/" & fattura.anno)
        Dim riga As New Record_Fattura_Dettaglio
        ' The invoice line points at the invoice, not at the patient: its codice is
        ' fattura.rowguid. The last check of the next output compares this with the reread invoice
        ' and prints True when the link held.
        riga.codice = fattura.rowguid
        riga.prestazione = "VISITA DI CONTROLLO"
        riga.tariffa = 80
        Console.WriteLine("ELB-4 riga della fattura: " & riga.Insert(GB.MyDB))
        Dim fattura2 As New Record_Fattura(GB.MyDB)
        fattura2.ReadByGuid(fattura.rowguid, GB.MyDB)
        Dim riga2 As New Record_Fattura_Dettaglio
        riga2.ReadByGuid(riga.rowguid, GB.MyDB)
        Console.WriteLine("ELB-4 fattura riletta: " & fattura2.rc & " n. " & fattura2.numero & " " & fattura2.intestazione & "; riga " & riga2.rc & " " & riga2.prestazione & " " & riga2.tariffa & " euro, della fattura: " & (riga2.codice = fattura2.rowguid))

        ' ELB-5: ricetta con i farmaci e un'esenzione, applicabile secondo il catalogo (tab_esenzioni)
        Dim esenzione As New Record_Esenzione
        esenzione.codice = riletto.rowguid
        esenzione.esenzione = "013"
        ' The code "013" appears in the exemption, the catalog entry (ssn) and the prescription.
        ' Keep the three equal when changing the example, since the catalog decides which
        ' exemptions are applicable.
        esenzione.codice_ssn = "013"
        esenzione.scadenza = New Date(2030, 12, 31)
        esenzione.valida = True
        Console.WriteLine("ELB-5 esenzione: " & esenzione.Insert(GB.MyDB))
        Dim catalogo As New Record_tab_esenzioni
        catalogo.nome = "DIABETE MELLITO"
        catalogo.ssn = "013"
        Console.WriteLine("ELB-5 esenzione nel catalogo: " & catalogo.Insert(GB.MyDB))
        Dim ricetta As New Record_Ricette
        ricetta.codice = riletto.rowguid
        ricetta.data = Today
        ricetta.esenzione_numero_patologia = "013"
        Console.WriteLine("ELB-5 ricetta: " & ricetta.Insert(GB.MyDB))
        Dim farmaco As New Record_Ricette_Dettaglio
        ' id takes the prescription's rowguid and codice the patient's, with progressivo 1 as the
        ' first line. listaFarmaciPrescrizione below is asked by that same prescription rowguid.
        farmaco.id = ricetta.rowguid
        farmaco.codice = riletto.rowguid
        farmaco.progressivo = 1
        farmaco.pezzi = 2
        farmaco.nome = "ASPIRINA 500 MG"
        farmaco.codice_aic = "004763114"
        Console.WriteLine("ELB-5 dettaglio: " & farmaco.Insert(GB.MyDB))
        Dim farmaci = Record_Ricette.listaFarmaciPrescrizione(ricetta.rowguid, GB.MyDB)
        Dim esenzioni = Record_Esenzione.get_lista_esenzioni_paziente(riletto.rowguid, GB.MyDB)
        ' Both lists are printed through Count and Values, so the output shows one entry per row
        ' read back; one drug and one exemption are expected here.
        Console.WriteLine("ELB-5 riletti: " & farmaci.Count & " farmaco (" & String.Join(", ", farmaci.Values.Select(Function(f) f.nome & " x" & f.pezzi)) & "), " & esenzioni.Count & " esenzione (" & String.Join(", ", esenzioni.Values.Select(Function(e) e.esenzione & " scade " & e.scadenza.ToString("dd/MM/yyyy"))) & ")")
        Console.WriteLine("ELB-5 esenzioni applicabili: " & String.Join(", ", riletto.esenzioni_applicabili.Keys) & "; non valide " & riletto.esenzioni_non_valide.Count)

        ' ELB-6: esiti di laboratorio
        Dim esito As New Record_Esami_Esiti
        esito.codice = riletto.rowguid
        ' The result hangs from the prescription through id and progressivo, and
        ' ReadByIdProgressivo below looks it up by the same pair.
        esito.id = ricetta.rowguid
        esito.progressivo = 1
        esito.data = New Date(2024, 3, 5, 9, 30, 0)
        esito.tipo = "LA"
        esito.nome = "GLICEMIA"
        esito.esito = "95 mg/dl"
        Console.WriteLine("ELB-6 esito: " & esito.Insert(GB.MyDB))
        Dim esito2 As New Record_Esami_Esiti
        esito2.ReadByIdProgressivo(ricetta.rowguid, 1, GB.MyDB)
        Console.WriteLine("ELB-6 riletto: " & esito2.rc & " " & esito2.nome & " = " & esito2.esito & " del " & esito2.data.ToString("dd/MM/yyyy HH:mm"))
        ' Both range bounds are midnight of 5 Mar 2024, while the result is dated 09:30 that day,
        ' so whether it is removed depends on how cancellaEsitiPerDataRange treats the end of the
        ' range. The ReadByGuid that follows shows the outcome. This call takes GB, not GB.MyDB.
        Console.WriteLine("ELB-6 cancellazione per intervallo di date: " & Record_Esami_Esiti.cancellaEsitiPerDataRange(New Date(2024, 3, 5), New Date(2024, 3, 5), riletto.rowguid, "LA", GB) & ", poi " & New Record_Esami_Esiti().ReadByGuid(esito.rowguid, GB.MyDB))

        ' ELB-3: eliminazione del paziente con le schede collegate
        Console.WriteLine("ELB-3 eliminazione: " & Record_Assistito_Anagrafica.EliminaPaziente(riletto, GB.MyDB, "AUT"))
        Dim dopo As New Record_Assistito_Anagrafica
        Dim allergia3 As New Record_Allergie
        ' Both reads run after EliminaPaziente, so their return codes show whether the patient and
        ' the linked allergy are gone.
        Console.WriteLine("ELB-3 dopo l'eliminazione: paziente " & dopo.Read(trovato.id_assistito, GB.MyDB) & ", allergia " & allergia3.ReadByGuid(allergia.rowguid, GB.MyDB))

        ' ELB-7: ricerca nel prontuario (riga scritta con i parametri di insert_with_binaries), prodotto scritto con Record_Prontuario
        Console.WriteLine("ELB-7 inserimento frm_tab17: " & GB.MyTB.insert_with_binaries("frm_tab17", New String() {"rowguid", "codice", "descrizione", "elemento_attivo", "numero_massi_pezzi"}, New Object() {Guid.NewGuid, "PT", "PIANO TERAPEUTICO", "S", 6}))
        Dim prescrivibilita As New frm_tab17_prescrivibilita
        ' Looks up, in the table archive MyTB, the row written above through insert_with_binaries
        ' with codice "PT".
        prescrivibilita.ReadByCodice("PT", GB.MyTB)
        Console.WriteLine("ELB-7 ricerca per codice: " & prescrivibilita.rc & " " & prescrivibilita.descrizione & ", attivo " & prescrivibilita.attivo & ", massimo pezzi " & prescrivibilita.numero_massimo_pezzi)
        Dim prodotto As New Record_Prontuario
        prodotto.codice_prodotto = "012345678"
        prodotto.descrizione = "FARMACO DI PROVA 10 MG"
        prodotto.prezzo_1_in_euro = 4.5
        Console.WriteLine("ELB-7 Record_Prontuario inserimento: " & prodotto.Insert(GB.MyTB))
        prodotto.classe_1 = "A"
        prodotto.prezzo_1_in_euro = 5.25
        ' Update reuses the object just inserted. The reread below by its rowguid should show
        ' class A and 5.25 in place of 4.5.
        Console.WriteLine("ELB-7 Record_Prontuario aggiornamento: " & prodotto.Update(GB.MyTB))
        Dim prodotto2 As New Record_Prontuario
        prodotto2.ReadByGuid(prodotto.rowguid, GB.MyTB)
        Console.WriteLine("ELB-7 riletto: " & prodotto2.rc & " " & prodotto2.descrizione & ", classe " & prodotto2.classe_1 & ", " & prodotto2.prezzo_1_in_euro & " euro")

        ' ELB-8: utente principale creato all'apertura di un archivio senza utenti, poi un utente con livello di abilitazione
        Console.WriteLine("ELB-8 createDefaultUser: " & GB.MyDB.createDefaultUser().ToString & ", titolare dell'archivio " & GB.MyDB.Titolare.titolare_archivio & ", utenti " & Record_Utenti.getListaUtenti(GB.MyDB).Count)
        Dim utente As New Record_Utenti
        utente.utente = "segreteria"
        utente.nome = "ANNA"
        utente.cognome = "BIANCHI"
        utente.tipoUtente = Record_Utenti.enTipoUtente.Personale_di_studio
        utente.utente_master = "N"
        utente.Abilitazione_Completa()
        ' Assigned after Abilitazione_Completa, so this is the value left in abi14 whatever that
        ' call set.
        utente.abi14 = "lettura"
        Console.WriteLine("ELB-8 utente: " & utente.Insert(GB.MyDB))
        Dim utente2 As New Record_Utenti
        ' The name is asked in upper case although it was stored as "segreteria", so the read
        ' finds it only if the lookup ignores case.
        utente2.ReadByNomeUtente("SEGRETERIA", GB.MyDB)
        Console.WriteLine("ELB-8 riletto: " & utente2.rc & " " & utente2.utente & " (" & utente2.tipoUtente.ToString & "), esami di laboratorio: " & utente2.LivelloAbilitazione(DbObj.Esami_Laboratorio).ToString & ", anagrafica: " & utente2.LivelloAbilitazione(DbObj.Dati_Anagrafici).ToString)

        ' ELB-10: database, tabelle, archivio principale
        Dim dbs As myDataView = Nothing
        ' dbs starts as Nothing and is read only after sp_databases has run, because the
        ' concatenation evaluates left to right. If the call left it Nothing, dbs.Count would
        ' throw NullReferenceException.
        Console.WriteLine("ELB-10 sp_databases: " & GB.MyTB.sp_databases(dbs) & " -> " & String.Join(", ", Enumerable.Range(0, dbs.Count).Select(Function(i) dbs.getStringValue(i, "DATABASE_NAME"))))
        Dim tabelle As myDataView = Nothing
        Console.WriteLine("ELB-10 sp_tables prontuario: " & GB.MyTB.sp_tables(tabelle, "prontuario") & " -> " & String.Join(", ", Enumerable.Range(0, tabelle.Count).Select(Function(i) tabelle.getStringValue(i, "TABLE_NAME"))))
        Dim dettaglio As myDataView = Nothing
        Dim rcDettaglio As String = GB.MyTB.sp_databases_detailed(dettaglio)
        ' Unlike the two lists above, dettaglio is tested for Nothing before use, so a failing
        ' call prints only its return code.
        Console.WriteLine("ELB-10 sp_databases_detailed: " & rcDettaglio & " -> " & If(dettaglio Is Nothing, "", String.Join(", ", Enumerable.Range(0, dettaglio.Count).Select(Function(i) dettaglio.getStringValue(i, "name") & " " & dettaglio.getIntegerValue(i, "size") & " KB"))))
        ' isMasterDB is read before and after setAsMasterDB within one left-to-right expression,
        ' so the two printed values bracket the call.
        Console.WriteLine("ELB-10 archivio principale prima: " & GB.MyDB.isMasterDB & ", setAsMasterDB: " & GB.MyDB.setAsMasterDB() & ", dopo: " & GB.MyDB.isMasterDB)
        GB.MyDB.close()
        GB.MyTB.close()
    End Sub

End Module

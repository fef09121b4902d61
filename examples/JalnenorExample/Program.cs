// Example (the Integra side): with this machine's settings for the SQL Server stand-in (the
// connection file named by HKLM\SOFTWARE\VALVIVEX\JALNENOR\Config\current_connection, see
// stubs/SqlServer/) it writes the parameters and holder files and the registry values Utils reads
// besides it, then runs DAL-1 ... DAL-7 through JALNENORDataAccess and reads each result back.
//   JalnenorExample.exe <folder for the parameters and holder files>
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ELBERIA;
using Microsoft.Win32;
using valvivex.CDA.Reader;
using valvivex.Integra.DAL.Exceptions;
using valvivex.Integra.DAL.JALNENOR;
using valvivex.Integra.Model.AttiClinici.PatientSummary;
using valvivex.Integra.Model.Soggetti;

static class Program
{
    /// <summary>
    /// Registro holds the full key name including the HKEY_LOCAL_MACHINE root, the form
    /// Registry.GetValue and Registry.SetValue take.
    /// </summary>
    const string Registro = "HKEY_LOCAL_MACHINE\\SOFTWARE\\VALVIVEX\\JALNENOR\\Config";

    static int Main(string[] args)
    {
        // Without the folder argument the program prints its usage and exits with 2, leaving
        // registry and files untouched.
        if (args.Length < 1)
        {
            Console.WriteLine("uso: JalnenorExample <cartella>");
            return 2;
        }
        // Made absolute because the parameter and holder file paths built from it are stored in
        // the registry below; CreateDirectory does nothing when the folder already exists.
        string cartella = Path.GetFullPath(args[0]);
        Directory.CreateDirectory(cartella);
        // A fixed user GUID, so later runs find the same user record and the insert below happens
        // only once.
        Guid utente = new Guid("5a0e0c3e-7d1b-4a55-9a43-0d6f3c1b2e01");

        // The archive's global state as the host program builds it; Utils keeps the same object.
        Utils.oGB = new Data_Global();
        // Global.GB is pointed at the same Data_Global as Utils.oGB before Init runs on it.
        Global.GB = Utils.oGB;
        Utils.oGB.Init();

        // DAL-1: this machine's connection file, then the parameters, holder and user values.
        string fileConn = (string)Registry.GetValue(Registro, "current_connection", "");
        // Load reports problems through errore by reference; it starts empty and is printed as
        // returned, next to the connection's patient data source.
        string errore = "";
        Data_Connessione conn = new Data_Connessione().Load(fileConn, ref errore);
        Console.WriteLine("DAL-1 file di connessione " + fileConn + ": " + errore + ", " + conn.DataSource_Assistiti);
        string filePar = Path.Combine(cartella, "predefiniti.parametri.xml");
        string fileTit = Path.Combine(cartella, "predefinito.titolare.xml");
        // The parameter and holder files are written before their paths go into the registry, and
        // all four registry values are set before ConnectCurrentDb runs.
        Global.obj_Parametri.Save(filePar);
        Utils.oGB.obj_Titolare = new Data_Titolare { Nome_Titolare = "Studio di prova" };
        Utils.oGB.obj_Titolare.Save(fileTit);
        Registry.SetValue(Registro, "parametri", filePar);
        Registry.SetValue(Registro, "titolare", fileTit);
        Registry.SetValue(Registro, "db_rete", "");
        Registry.SetValue(Registro, "utenteLoggato", utente.ToString());

        // The archive's own records the connection needs: the holder ("timbro") and the logged-in
        // user, written through ELBERIA when missing.
        var db = new SQL(ref Utils.oGB);
        // A direct connection of type assistiti built from the loaded settings, closed again
        // before ConnectCurrentDb.
        db.setConnection(conn, SQL.enConnectionType.assistiti);
        Console.WriteLine("archivio aperto: " + db.open() + ", titolare: " + new Record_Titolare().ReadByTipo("timbro", ref db, true));
        // The user is inserted only when ReadByGuid returns "NF"; otherwise nothing is printed for
        // it.
        if (new Record_Utenti().ReadByGuid(utente, ref db) == "NF")
            Console.WriteLine("utente inserito: " + new Record_Utenti { rowguid = utente, utente = "medico", nome = "Mario", cognome = "Bianchi", codice_fiscale = "BNCMRA60A01F205Z" }.Insert(ref db));
        db.close();

        Console.WriteLine("DAL-1 ConnectCurrentDb: " + Utils.ConnectCurrentDb());
        Console.WriteLine("DAL-1 pazienti: " + Utils.oGB.MyDB.DataSource + " / " + Utils.oGB.MyDB.InitialCatalog +
                          ", prontuario: " + Utils.oGB.MyTB.DataSource + " / " + Utils.oGB.MyTB.InitialCatalog +
                          ", titolare: " + Utils.oGB.obj_Titolare.Nome_Titolare +
                          ", utente collegato: " + Utils.oGB.UtenteLoggato.rc + " " + Utils.oGB.UtenteLoggato.cognome);

        // DAL-6: the patient set up from its serialised record and found again by fiscal code.
        var nuovo = new Record_Assistito_Anagrafica();
        nuovo.cognome = "VERDI"; nuovo.nome = "LUIGI"; nuovo.sesso = "M";
        nuovo.codice_fiscale = "VRDLGU70C10F205X";
        nuovo.nascita_data = new DateTime(1970, 3, 10);
        // The patient reaches SetupPaziente as the string from SaveToMemoryString and is read back
        // by fiscal code; its rowguid as text is the patient code the DAL calls below take.
        string pazienteXml = nuovo.SaveToMemoryString();
        Console.WriteLine("DAL-6 SetupPaziente: " + TestHelper.SetupPaziente(pazienteXml));
        var paziente = TestHelper.getPazienteFromCodiceFiscale("VRDLGU70C10F205X");
        string codicePaziente = paziente.rowguid.ToString();
        Console.WriteLine("DAL-6 getPazienteFromCodiceFiscale: " + paziente.rc + " " + paziente.cognome + " " + paziente.nome + " " + codicePaziente);

        var dal = new JALNENORDataAccess();

        // DAL-2: the lab report imported twice (the second time it matches the stored results).
        XDocument cda = TestHelper.ReadCDAstringXml(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "referto.xml")));
        // The same document is imported twice; the count printed afterwards shows how many results
        // the two imports left for that report id.
        dal.ImportaReferto(cda);
        dal.ImportaReferto(cda);
        Console.WriteLine("DAL-2 esiti dopo due importazioni dello stesso referto: " + TestHelper.GetEsitiLaboratorioFromIdCDA("LAB.2026.000777").Count);
        foreach (var esito in TestHelper.GetEsitiLaboratorioFromIdCDA("LAB.2026.000777"))
        {
            Console.WriteLine("DAL-2 esito: " + esito.nome + " (" + esito.codice_reg + ") data " + esito.data.ToString("yyyy-MM-dd") + " anomalo='" + esito.esito + "'");
            foreach (var a in esito.myEsito.oAnalita)
                Console.WriteLine("DAL-2     " + a.oNome + " = " + a.oEsito + " " + a.oMisura + " [" + a.oRiferimento + "] flag '" + a.oFlag + "'");
        }

        // DAL-3: exemptions.
        var esenzione = new Esenzione { CodiceEsenzione = "048", CodiceProblema = "0001", Descrizione = "Patologia neoplastica", DataScadenza = new DateTime(2027, 12, 31) };
        Console.WriteLine("DAL-3 esiste prima: " + dal.ExistsEsenzionePaziente(codicePaziente, esenzione));
        dal.SaveEsenzionePaziente(codicePaziente, esenzione);
        Console.WriteLine("DAL-3 esiste dopo il salvataggio: " + dal.ExistsEsenzionePaziente(codicePaziente, esenzione));
        esenzione.Descrizione = "Patologia neoplastica maligna";
        dal.UpdateEsenzionePaziente(codicePaziente, esenzione);
        var letta = new Record_Esenzione();
        // The search key joins CodiceEsenzione and CodiceProblema with a dot, 048 and 0001,
        // reading back the row Update changed.
        letta.Search("048.0001", paziente.rowguid, ref Utils.oGB.MyDB);
        Console.WriteLine("DAL-3 riletta dopo l'aggiornamento: " + letta.codice_ssn + " '" + letta.esenzione + "' scadenza " + letta.scadenza.ToString("yyyy-MM-dd"));
        dal.RemoveEsenzionePaziente(codicePaziente, esenzione);
        Console.WriteLine("DAL-3 esiste dopo la rimozione: " + dal.ExistsEsenzionePaziente(codicePaziente, esenzione));
        // Saved again after the removal, plus a second exemption with only a code, so two
        // exemptions have been saved when the list is counted before RemoveEsenzioniPaziente.
        dal.SaveEsenzionePaziente(codicePaziente, esenzione);
        dal.SaveEsenzionePaziente(codicePaziente, new Esenzione { CodiceEsenzione = "013" });
        Console.WriteLine("DAL-3 esenzioni salvate: " + Record_Esenzione.get_lista_esenzioni_paziente(paziente.rowguid, ref Utils.oGB.MyDB).Count);
        dal.RemoveEsenzioniPaziente(codicePaziente);
        Console.WriteLine("DAL-3 esenzioni dopo la rimozione di tutte: " + Record_Esenzione.get_lista_esenzioni_paziente(paziente.rowguid, ref Utils.oGB.MyDB).Count);
        // A patient code that is not a GUID; a DALException's Code and Message are printed, while
        // any other exception type ends the program.
        try { dal.SaveEsenzionePaziente("non-un-guid", esenzione); }
        catch (DALException ex) { Console.WriteLine("DAL-3 codice paziente errato: " + ex.Code + " " + ex.Message); }

        // DAL-4: the mobility status stored in the patient's history.
        var anamnesi = new Record_Anamnesi { codice = paziente.rowguid, capacita_motoria_codice = "LA21286-5" };
        var anamnesiLetta = new Record_Anamnesi();
        // An existing history record replaces the new one when ReadByGuid returns "OK"; the code
        // is set again either way, and the reference comparison below picks Update for the read
        // record and Insert for the new one.
        if (anamnesiLetta.ReadByGuid(paziente.rowguid, ref Utils.oGB.MyDB) == "OK") anamnesi = anamnesiLetta;
        anamnesi.capacita_motoria_codice = "LA21286-5";
        Console.WriteLine("DAL-4 anamnesi salvata: " + (anamnesi == anamnesiLetta ? anamnesi.Update(ref Utils.oGB.MyDB) : anamnesi.Insert(ref Utils.oGB.MyDB)));
        var stato = new StatoPaziente();
        // stato is filled by reference, and its CapacitaMotoria supplies the code and description
        // printed.
        dal.GetCapacitaMotoria(ref stato, codicePaziente);
        Console.WriteLine("DAL-4 capacità motoria: " + stato.CapacitaMotoria.Codice + " " + stato.CapacitaMotoria.Descrizione);

        // DAL-5: a vaccination's reporting date.
        var vaccinazione = new Record_Immunizzazione { codice = paziente.rowguid, categoria = "Influenza", data_rendicontazione = new DateTime(2026, 11, 20) };
        Console.WriteLine("DAL-5 vaccinazione salvata: " + vaccinazione.Insert(ref Utils.oGB.MyDB));
        // The vaccination's rowguid after Insert is the id looked up; ?. prints an empty string
        // when no date comes back, while the unknown-id line below uses ?? to print null.
        Console.WriteLine("DAL-5 data di rendicontazione: " + dal.GetDataRendicontazioneByIdRowGuid(vaccinazione.rowguid.ToString())?.ToString("yyyy-MM-dd"));
        Console.WriteLine("DAL-5 vaccinazione sconosciuta: " + (dal.GetDataRendicontazioneByIdRowGuid(Guid.NewGuid().ToString())?.ToString() ?? "null"));

        // DAL-7: range and abnormal-flag strings.
        var items = new CDAItems();
        // Only the high end of the range is given, "5"; the range string and the flags for 6 and
        // -100 are all derived from that one item.
        items.Add(new CDAItem(PublicCatalogs.ExaminationFields.HighValueObservationRange, "5"));
        Console.WriteLine("DAL-7 range '" + Utils.getRangeString(items) + "', 6 anomalo '" + Utils.getAbnormalFlag(items, "6") + "', -100 anomalo '" + Utils.getAbnormalFlag(items, "-100") + "'");

        // DAL-6: the patient deleted again.
        Console.WriteLine("DAL-6 DeletePaziente: " + TestHelper.DeletePaziente(paziente.SaveToMemoryString()));
        // Searching again by fiscal code and counting the report's results shows what
        // DeletePaziente left; it was given the patient serialised the same way SetupPaziente got
        // it.
        Console.WriteLine("DAL-6 dopo la cancellazione: " + TestHelper.getPazienteFromCodiceFiscale("VRDLGU70C10F205X").rc +
                          ", esiti rimasti " + TestHelper.GetEsitiLaboratorioFromIdCDA("LAB.2026.000777").Count);
        return 0;
    }
}

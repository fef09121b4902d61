/*
 * Runs the data-access operations against the shared archive fixture. Each test then checks the
 * outcome by reading the archive directly. Every test that stores data works on a new patient with
 * a random fiscal code, so tests sharing the archive do not see each other's rows. Tests that
 * change the registry or the global connections put them back in a finally block, because
 * Utils.oGB and the registry are shared by the whole class.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ELBERIA;
using Microsoft.Win32;
using valvivex.Integra.DAL.Exceptions;
using valvivex.Integra.DAL.JALNENOR;
using valvivex.Integra.DAL.JALNENOR.Exceptions;
using valvivex.Integra.Model.AttiClinici.PatientSummary;
using valvivex.Integra.Model.Soggetti;
using Xunit;

namespace JALNENOR.Tests
{
    /// <summary>
    /// DAL-1 … DAL-6 through JALNENORDataAccess against the SQL Server stand-in, each result read
    /// back from the archive.
    /// </summary>
    public class JalnenorTests : IClassFixture<ArchivioFixture>
    {
        readonly ArchivioFixture archivio;
        /// <summary>
        /// xUnit builds a new class instance for each test, so each test gets a fresh data-access
        /// object while the archive fixture is shared.
        /// </summary>
        readonly JALNENORDataAccess dal = new JALNENORDataAccess();

        public JalnenorTests(ArchivioFixture archivio)
        {
            this.archivio = archivio;
            // Runs before every test, so each one starts with both connections open even if an
            // earlier test closed or replaced them.
            Utils.ConnectCurrentDb();
        }

        static string NuovoCF()
        {
            // "TST" plus 13 hex characters gives 16 characters, the length of a fiscal code, and
            // makes the code unique per call.
            return "TST" + Guid.NewGuid().ToString("N").Substring(0, 13).ToUpperInvariant();
        }

        static Record_Assistito_Anagrafica NuovoPaziente(string cf)
        {
            var p = new Record_Assistito_Anagrafica { cognome = "ROSSI", nome = "ANNA", sesso = "F", codice_fiscale = cf, nascita_data = new DateTime(1980, 1, 1) };
            // The record is stored through its serialised form and then read back by fiscal code,
            // so the caller gets the archived copy with its rowguid.
            Assert.True(TestHelper.SetupPaziente(p.SaveToMemoryString()));
            return TestHelper.getPazienteFromCodiceFiscale(cf);
        }

        static XDocument Referto(string cf, string doc, string ricetta)
        {
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            // The template's {CF}, {DOC} and {RICETTA} placeholders tie the report to this test's
            // patient, document id and prescription.
            return TestHelper.ReadCDAstringXml(File.ReadAllText(Path.Combine(bin, "Data", "referto.xml")).Replace("{CF}", cf).Replace("{DOC}", doc).Replace("{RICETTA}", ricetta));
        }

        [Fact]
        public void DAL1_ConnectCurrentDb_opens_both_databases_from_registry_and_files()
        {
            Assert.True(Utils.ConnectCurrentDb());
            Assert.Equal("assistiti", Utils.oGB.MyDB.InitialCatalog);
            Assert.Equal("prontuario", Utils.oGB.MyTB.InitialCatalog);
            Assert.Equal("OK", Utils.oGB.UtenteLoggato.rc);
            Assert.Equal("N", Global.obj_Parametri.Rete);
        }

        [Fact]
        public void DAL1_ConnectMaster_opens_the_patient_database_named_under_the_holder_key()
        {
            string chiave = "HKEY_LOCAL_MACHINE\\SOFTWARE\\VALVIVEX\\JALNENOR\\Config\\" + Utils.oGB.obj_Titolare.Codice_Utente;
            Registry.SetValue(chiave, "master_user", "sa");
            Registry.SetValue(chiave, "master_pwd", "standin");
            Registry.SetValue(chiave, "master_path", Utils.oGB.MyDB.DataSource);
            Registry.SetValue(chiave, "master_name", "assistiti");
            Registry.SetValue(chiave, "master_rete", "");
            // the first master connection: no patient connection is open yet
            Utils.oGB.MyDB.close();
            // Clearing MyDB makes ConnectMaster take its path for a first connection. The finally
            // block restores the usual connection for later tests.
            Utils.oGB.MyDB = null;
            try
            {
                Assert.True(Utils.ConnectMaster());
                Assert.Equal("assistiti", Utils.oGB.MyDB.InitialCatalog);
                Assert.Equal("N", Global.obj_Parametri.Rete);
            }
            finally
            {
                Utils.ConnectCurrentDb();
            }
        }

        [Fact]
        public void DAL1_missing_connection_file_raises_INTDFDDAL_02000()
        {
            const string chiave = "HKEY_LOCAL_MACHINE\\SOFTWARE\\VALVIVEX\\JALNENOR\\Config";
            Registry.SetValue(chiave, "current_connection", Path.Combine(archivio.Cartella, "mancante.connessione.xml"));
            try
            {
                var ex = Assert.Throws<DFDDALException>(() => Utils.ConnectCurrentDb());
                Assert.Equal("INTDFDDAL_02000", ex.Code);
                Assert.StartsWith("[INTDFDDAL_02000] Errore di accesso all'archivio JALNENOR: Impossibile aprire il file", ex.Message);
            }
            finally
            {
                // Puts back the fixture's connection file, or every later test in the class would
                // fail while connecting.
                Registry.SetValue(chiave, "current_connection", archivio.FileConnessione);
            }
        }

        [Fact]
        public void DAL2_ImportaReferto_stores_results_with_flags_and_matches_them_on_reimport()
        {
            string cf = NuovoCF(), doc = "DOC." + cf;
            var paziente = NuovoPaziente(cf);
            dal.ImportaReferto(Referto(cf, doc, "999999999999999"));
            // The second import of the same document must update the results, not add to them, so
            // exactly two rows are expected below.
            dal.ImportaReferto(Referto(cf, doc, "999999999999999"));

            // Sorting by code fixes the order: index 0 is 90.27.1, which is flagged and has one
            // analyte; index 1 is 90.44.3, which has no flag and two analytes.
            var esiti = TestHelper.GetEsitiLaboratorioFromIdCDA(doc).OrderBy(e => e.codice_reg).ToList();
            Assert.Equal(new[] { "90.27.1", "90.44.3" }, esiti.Select(e => e.codice_reg));
            Assert.All(esiti, e => Assert.Equal(paziente.rowguid, e.codice));
            Assert.Equal("S", esiti[0].esito);
            Assert.Equal("", esiti[1].esito);
            Assert.Equal("70 ÷ 100", esiti[0].myEsito.oAnalita.Single().oRiferimento);
            // The reference ranges appear in the same "min ÷ max" and "< max" forms that DAL7
            // checks for getRangeString.
            Assert.Equal(new[] { "135 ÷ 145", "< 5" }, esiti[1].myEsito.oAnalita.Select(a => a.oRiferimento));
        }

        [Theory]
        [InlineData("123451234567890", "12345", "1234567890")]
        [InlineData("A54321B9876543210", "54321", "9876543210")]
        public void DAL2_ImportaReferto_matches_the_result_of_the_prescription(string ricetta, string estremi_1, string estremi_2)
        {
            string cf = NuovoCF(), doc = "DOC." + cf;
            var paziente = NuovoPaziente(cf);
            // The expected split comes from the inline data. The 15-digit prescription gives its
            // first 5 and last 10 digits. The form with letters gives the 5 digits after "A" and
            // the 10 after "B".
            var esame = new Record_Esami { codice = paziente.rowguid, estremi_1 = estremi_1, estremi_2 = estremi_2 };
            Assert.Equal("OK", esame.Insert(ref Utils.oGB.MyDB));
            var esistente = new Record_Esami_Esiti { id = esame.rowguid, codice = paziente.rowguid, codice_reg = "90.27.1", nome = "GLUCOSIO", tipo = "LA" };
            Assert.Equal("OK", esistente.Insert(ref Utils.oGB.MyDB));

            dal.ImportaReferto(Referto(cf, doc, ricetta));

            var glucosio = TestHelper.GetEsitiLaboratorioFromIdCDA(doc).Where(e => e.codice_reg == "90.27.1").ToList();
            // Exactly one glucose result remains, and it has the pre-existing rowguid, so the
            // import filled in that prescription's row instead of adding one.
            Assert.Equal(esistente.rowguid, Assert.Single(glucosio).rowguid);
        }

        [Fact]
        public void DAL2_ImportaReferto_for_a_patient_not_in_the_archive_raises_PATIENT_READ_FAILED()
        {
            string cf = NuovoCF();
            // No patient is created for this fiscal code, so the lookup by code fails.
            var ex = Assert.Throws<DALException>(() => dal.ImportaReferto(Referto(cf, "DOC." + cf, "")));
            Assert.Equal("PATIENT_READ_FAILED", ex.Code);
            Assert.Equal("[PATIENT_READ_FAILED] Impossibile leggere il paziente " + cf, ex.Message);
            // The failed import leaves no results stored for the document.
            Assert.Empty(TestHelper.GetEsitiLaboratorioFromIdCDA("DOC." + cf));
        }

        [Fact]
        public void DAL3_esenzioni_exist_save_update_remove_and_remove_all()
        {
            var paziente = NuovoPaziente(NuovoCF());
            string codice = paziente.rowguid.ToString();
            var esenzione = new Esenzione { CodiceEsenzione = "048", CodiceProblema = "0001", Descrizione = "prima" };

            Assert.False(dal.ExistsEsenzionePaziente(codice, esenzione));
            dal.SaveEsenzionePaziente(codice, esenzione);
            Assert.True(dal.ExistsEsenzionePaziente(codice, esenzione));
            // An exemption with the same code but no problem code is not found, so the match also
            // uses CodiceProblema.
            Assert.False(dal.ExistsEsenzionePaziente(codice, new Esenzione { CodiceEsenzione = "048" }));

            esenzione.Descrizione = "seconda";
            dal.UpdateEsenzionePaziente(codice, esenzione);
            var letta = new Record_Esenzione();
            // The search key joins exemption code and problem code with a dot, as in "048" and
            // "0001" giving "048.0001".
            Assert.Equal("OK", letta.Search("048.0001", paziente.rowguid, ref Utils.oGB.MyDB));
            Assert.Equal("seconda", letta.esenzione);

            dal.RemoveEsenzionePaziente(codice, esenzione);
            Assert.False(dal.ExistsEsenzionePaziente(codice, esenzione));

            dal.SaveEsenzionePaziente(codice, esenzione);
            dal.SaveEsenzionePaziente(codice, new Esenzione { CodiceEsenzione = "013" });
            // Two rows: the re-saved 048 and the new 013, since the earlier Remove deleted the
            // first copy.
            Assert.Equal(2, Record_Esenzione.get_lista_esenzioni_paziente(paziente.rowguid, ref Utils.oGB.MyDB).Count);
            dal.RemoveEsenzioniPaziente(codice);
            Assert.Empty(Record_Esenzione.get_lista_esenzioni_paziente(paziente.rowguid, ref Utils.oGB.MyDB));
        }

        [Fact]
        public void DAL3_wrong_parameters_raise_PARAMETER_ERROR()
        {
            var esenzione = new Esenzione { CodiceEsenzione = "048" };
            var ex = Assert.Throws<DALException>(() => dal.SaveEsenzionePaziente("non-un-guid", esenzione));
            Assert.Equal("PARAMETER_ERROR", ex.Code);
            Assert.Equal("[PARAMETER_ERROR] Parametri non validi.", ex.Message);
            // The second call uses a valid GUID but an exemption with no code, and it is rejected
            // with the same code.
            Assert.Equal("PARAMETER_ERROR", Assert.Throws<DALException>(() => dal.ExistsEsenzionePaziente(Guid.NewGuid().ToString(), new Esenzione())).Code);
        }

        [Fact]
        public void DAL4_GetCapacitaMotoria_decodes_the_stored_code()
        {
            var paziente = NuovoPaziente(NuovoCF());
            var stato = new StatoPaziente();
            dal.GetCapacitaMotoria(ref stato, paziente.rowguid.ToString());
            // With no anamnesis row for the patient, CapacitaMotoria stays null and no exception
            // is raised.
            Assert.Null(stato.CapacitaMotoria);

            Assert.Equal("OK", new Record_Anamnesi { codice = paziente.rowguid, capacita_motoria_codice = "LA4270-0" }.Insert(ref Utils.oGB.MyDB));
            dal.GetCapacitaMotoria(ref stato, paziente.rowguid.ToString());
            Assert.Equal("LA4270-0", stato.CapacitaMotoria.Codice);
            Assert.Equal("Allettato", stato.CapacitaMotoria.Descrizione);
        }

        [Fact]
        public void DAL5_GetDataRendicontazioneByIdRowGuid_reads_the_date_and_null_when_unset()
        {
            var paziente = NuovoPaziente(NuovoCF());
            var resa = new Record_Immunizzazione { codice = paziente.rowguid, data_rendicontazione = new DateTime(2026, 11, 20) };
            var non_resa = new Record_Immunizzazione { codice = paziente.rowguid };
            Assert.Equal("OK", resa.Insert(ref Utils.oGB.MyDB));
            Assert.Equal("OK", non_resa.Insert(ref Utils.oGB.MyDB));

            Assert.Equal(new DateTime(2026, 11, 20), dal.GetDataRendicontazioneByIdRowGuid(resa.rowguid.ToString()));
            Assert.Null(dal.GetDataRendicontazioneByIdRowGuid(non_resa.rowguid.ToString()));
            // A non-GUID id gives null here, unlike the exemption calls, which raise
            // PARAMETER_ERROR.
            Assert.Null(dal.GetDataRendicontazioneByIdRowGuid("non-un-guid"));
        }

        [Fact]
        public void DAL6_TestHelper_sets_up_finds_and_deletes_a_patient()
        {
            string cf = NuovoCF();
            var paziente = NuovoPaziente(cf);
            Assert.Equal("OK", paziente.rc);
            paziente.cognome = "BIANCHI";
            // Saving again with an existing fiscal code succeeds and replaces the surname, so
            // SetupPaziente updates as well as creates.
            Assert.True(TestHelper.SetupPaziente(paziente.SaveToMemoryString()));
            Assert.Equal("BIANCHI", TestHelper.getPazienteFromCodiceFiscale(cf).cognome);

            Assert.True(TestHelper.DeletePaziente(paziente.SaveToMemoryString()));
            // After deletion the lookup returns a record whose rc is "NF" rather than null.
            Assert.Equal("NF", TestHelper.getPazienteFromCodiceFiscale(cf).rc);
        }
    }
}

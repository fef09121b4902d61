/*
 * Tests the ACN2009-to-Integra migration tool inside a throwaway folder tree. Each test points the
 * user-settings root at an AppData folder inside the tree and makes the tree the current
 * directory. It then writes the ACN2009 files it needs and either calls HelperConfig directly or
 * runs the tool's entry point. The current directory, the environment variable and the
 * ConfigsTarget fields are process-wide, so the constructor sets all of them again for each test.
 * Dispose puts back only the current directory.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using valvivex.Migrate.ACN2009ToIntegra;
using Xunit;

namespace Tools.Tests
{
    // Under Mono the Program Files folder is empty, so ACN2009's folder is taken from the current
    // directory; %APPDATA% is $XDG_CONFIG_HOME.
    public class MigrazioneTests : IDisposable
    {
        /// <summary>
        /// Comes from Comune.NuovaCartella; every path the tests build is rooted here.
        /// </summary>
        readonly string dir = Comune.NuovaCartella();
        /// <summary>
        /// Saved so Dispose can put back the directory the constructor changes.
        /// </summary>
        readonly string precedente = Environment.CurrentDirectory;

        public MigrazioneTests()
        {
            Directory.CreateDirectory(Path.Combine(dir, "AppData"));
            // Both sides now resolve under dir: the ACN2009 folder relative to the current
            // directory, and user settings under AppData through XDG_CONFIG_HOME.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(dir, "AppData"));
            Environment.CurrentDirectory = dir;
            // These fields are static and shared by every test, and tests that change
            // TipoApplicazione depend on this reset. Together the two values pick the
            // IntegraDOGE/V user folder, where the migration state file is read and written.
            ConfigsTarget.TipoApplicazione = "V";
            ConfigsTarget.ProjectIdentifier = "IntegraDOGE";
        }

        public void Dispose()
        {
            Environment.CurrentDirectory = precedente;
        }

        // The folder as the program names it (relative, with backslashes): Mono's IOMAP does not
        // map such a relative path, so a link with that literal name points at the real folder.
        void Installa(string cartella, string file, string xml)
        {
            // The real folder is made first so the link made next has a target; ln -sfn replaces
            // an existing link instead of creating one inside the folder it points to.
            Directory.CreateDirectory(Path.Combine(dir, cartella));
            if (!File.Exists(Path.Combine(dir, cartella.Replace('/', '\\'))))
                Comune.Esegui("ln", "-sfn \"" + cartella + "\" \"" + cartella.Replace('/', '\\') + "\"", dir);
            // Written through the real folder, so the program finds the same file under the
            // backslash name.
            File.WriteAllText(Path.Combine(dir, cartella, file), xml);
        }

        void ConfigUtente(string tipo, string xml)
        {
            // Mirrors the layout under %APPDATA% with tipo as the last level; for example, V gives
            // .../ACN2009/V/IntegraUserSettings.xml.
            string d = Path.Combine(dir, "AppData", "VALVIVEX", "Integra", "ACN2009", tipo);
            Directory.CreateDirectory(d);
            File.WriteAllText(Path.Combine(d, "IntegraUserSettings.xml"), xml);
        }

        [Fact]
        public void StartMigratesAnInstalledAcn2009Once()
        {
            // Fixture files in the test output folder: one ACN2009 install plus its user settings
            // for type V.
            string dati = Path.Combine(Comune.Bin, "Data", "001");
            Installa("VALVIVEX/ACN2009", "IntegraSettings.xml", File.ReadAllText(Path.Combine(dati, "ProgramFiles", "VALVIVEX", "ACN2009", "IntegraSettings.xml")));
            ConfigUtente("V", File.ReadAllText(Path.Combine(dati, "AppData", "VALVIVEX", "Integra", "ACN2009", "V", "IntegraUserSettings.xml")));
            // The run writes AcnMigrationState.xml into this folder, and the test checks it below.
            Directory.CreateDirectory(Path.Combine(dir, "AppData", "VALVIVEX", "Integra", "IntegraDOGE", "V"));

            // The tool runs twice in a row: the first run migrates, and the second must find the
            // state the first one recorded and report it instead of migrating again.
            string prima = Principale("V", "IntegraDOGE");
            string seconda = Principale("V", "IntegraDOGE");

            // \r is removed so the line check holds whichever line ending the output uses.
            Assert.Contains("catalog = ACN2009\n", prima.Replace("\r", ""));
            Assert.Contains("DbMode = SqlServer", prima);
            Assert.Equal("<MigrationState>Eseguita</MigrationState>", File.ReadAllText(Path.Combine(dir, "AppData", "VALVIVEX", "Integra", "IntegraDOGE", "V", "AcnMigrationState.xml")));
            // Each feature reads as name + visible + active. So prescrizione00 means the run
            // switched that feature off in the installed settings, while certificati stays at 11.
            Assert.Equal(new[] { "prescrizione00", "inps00", "certificati11" }, XDocument.Load(Path.Combine(dir, "VALVIVEX", "ACN2009", "IntegraSettings.xml"))
                .Descendants("feature").Select(f => (string)f.Attribute("name") + f.Attribute("visible").Value + f.Attribute("active").Value));
            Assert.Contains("Migrazione già registrata: Eseguita", seconda);
        }

        /// <summary>
        /// Runs the tool's Main, found as the entry point of the assembly that holds HelperConfig,
        /// with the given arguments, and returns everything it printed. Console.Out is restored in
        /// finally so a throwing run does not leave later tests writing into this buffer.
        /// </summary>
        static string Principale(params string[] args)
        {
            TextWriter console = Console.Out;
            StringWriter o = new StringWriter();
            Console.SetOut(o);
            try { typeof(HelperConfig).Assembly.EntryPoint.Invoke(null, new object[] { args }); }
            finally { Console.SetOut(console); }
            return o.ToString();
        }

        [Theory]
        [InlineData("V", "VALVIVEX/ACN2009", true, "vPost3009")]
        [InlineData("P", "DrareFen/Acn 2009", false, "v3009")]
        [InlineData("I", "VALVIVEX/ACN2009", false, null)]
        public void InstalledVersionIsDetected(string tipo, string cartella, bool post3009, string versione)
        {
            // Overrides the constructor's V so ConfigUtente's folder and the lookup use the same
            // type.
            ConfigsTarget.TipoApplicazione = tipo;
            if (post3009)
            {
                Installa(cartella, "IntegraSettings.xml", "<s/>");
                ConfigUtente(tipo, "<s/>");
            }
            else
            {
                Installa(cartella, "ExtDbConfig.xml", "<s/>");
                if (versione != null)
                    Installa(cartella, "Acn2009Settings.xml", "<s/>");
            }

            Assert.Equal(versione != null, HelperConfig.IsACNInstalled());
            if (versione != null)
                Assert.Equal(versione, HelperConfig.ACNInstalledVersion.ToString());
        }

        [Fact]
        public void DbConfigWinsOverSettings()
        {
            // Both files give a catalog, and the expected DB shows that ExtDbConfig.xml wins.
            // serverName appears only in Acn2009Settings.xml and is still read from there.
            Installa("VALVIVEX/ACN2009", "ExtDbConfig.xml", "<c><db><catalog value='DB'/></db></c>");
            Installa("VALVIVEX/ACN2009", "Acn2009Settings.xml", "<s><catalog value='S'/><serverName value='srv'/><dbType/></s>");
            Assert.True(HelperConfig.IsACNInstalled());

            Assert.Equal("DB", HelperConfig.GetConfigValue(SourceConfigKeys.catalog));
            Assert.Equal("srv", HelperConfig.GetConfigValue(SourceConfigKeys.serverName));
            // A key found in neither file reads as an empty string, not null.
            Assert.Equal("", HelperConfig.GetConfigValue(SourceConfigKeys.migrationExecutedWithSuccess));
            // An empty dbType element is expected to map to Compact35.
            Assert.Equal(DbMode.Compact35, HelperConfig.GetACN2009DbType());
        }

        [Fact]
        public void MigrationStateFileRoundTrips()
        {
            // Before the state file exists in this folder, the state reads as an empty string.
            Directory.CreateDirectory(Path.Combine(dir, "AppData", "VALVIVEX", "Integra", "IntegraDOGE", "V"));
            Assert.Equal("", HelperConfig.GetMigrationState());

            // The fragment is stored inside a MigrationState root, and reading it back returns the
            // text of the fragment, OK, not its markup.
            HelperConfig.SetMigrationState("<Esito>OK</Esito>");

            Assert.Equal("OK", HelperConfig.GetMigrationState());
            Assert.Equal("<MigrationState><Esito>OK</Esito></MigrationState>", XElement.Load(Path.Combine(dir, "AppData", "VALVIVEX", "Integra", "IntegraDOGE", "V", "AcnMigrationState.xml")).ToString(SaveOptions.DisableFormatting));
        }

        [Fact]
        public void SendsAreSwitchedOffInTheOlderSettingsWhenNoNewerOnes()
        {
            // Only the older Acn2009Settings.xml is installed, so both calls must edit that file
            // and turn each feature from visible=1 active=1 to 00.
            const string xml = "<s><features><feature name='prescrizione' visible='1' active='1'/><feature name='inps' visible='1' active='1'/></features></s>";
            Installa("VALVIVEX/ACN2009", "Acn2009Settings.xml", xml);

            HelperConfig.DisableACN2009SendPrescrizione();
            HelperConfig.DisableACN2009SendInps();

            Assert.All(XDocument.Load(Path.Combine(dir, "VALVIVEX", "ACN2009", "Acn2009Settings.xml")).Descendants("feature"),
                f => Assert.Equal("00", f.Attribute("visible").Value + f.Attribute("active").Value));
        }
    }
}

/*
 * Runs the ACN2009 migration from the command line. The two arguments go into ConfigsTarget, and
 * then HelperConfig is asked whether ACN2009 is installed and whether a migration state is already
 * stored. The exit code is 1 when it is not installed, and 0 when the migration was already
 * registered or has just been done.
 */
using System;

namespace valvivex.Migrate.ACN2009ToIntegra
{
    static class Program
    {
        /// <summary>
        /// Uso: valvivex.Migrate.ACN2009ToIntegra.exe TipoApplicazione ProjectIdentifier
        /// </summary>
        static int Main(string[] args)
        {
            // Both arguments are read before any check, so a call with fewer than two arguments
            // throws before anything is printed.
            ConfigsTarget.TipoApplicazione = args[0];
            ConfigsTarget.ProjectIdentifier = args[1];

            if (!HelperConfig.IsACNInstalled())
            {
                Console.WriteLine("ACN2009 non installato");
                return 1;
            }
            Console.WriteLine("ACN2009 installato: " + HelperConfig.ACNInstalledVersion);

            string stato = HelperConfig.GetMigrationState();
            // A non-empty state ends the run with 0 before the two disabling calls below.
            if (stato != string.Empty)
            {
                Console.WriteLine("Migrazione già registrata: " + stato);
                return 0;
            }

            foreach (SourceConfigKeys chiave in Enum.GetValues(typeof(SourceConfigKeys)))
                Console.WriteLine(chiave + " = " + HelperConfig.GetConfigValue(chiave));
            Console.WriteLine("DbMode = " + HelperConfig.GetACN2009DbType());

            HelperConfig.DisableACN2009SendPrescrizione();
            HelperConfig.DisableACN2009SendInps();
            // The state is written only after both disabling calls return, so if either of them
            // throws, no state is written.
            HelperConfig.SetMigrationState("Eseguita");
            Console.WriteLine("Stato migrazione: " + HelperConfig.GetMigrationState());
            return 0;
        }
    }
}

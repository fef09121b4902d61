/*
 * Adds or updates inbound allow rules in the Windows firewall by running netsh. One rule is for a
 * host program whose folder under Program Files and name come from settings. The other is for an
 * accessory program chosen by a one-letter code. Main calls SetAppFwRule for the host and then
 * SetAccFwRule, which resolves the accessory executable and reuses SetAppFwRule. SetAppFwRule uses
 * isOnFirewallEnabled to ask whether a rule with that name is reported enabled, then runs an
 * update or an add through ExecuteCommand.
 */
namespace fwIntegraRule
{
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Globalization;
    using Microsoft.Win32;
    using System.Threading;
    class Program
    {
        /// <summary>
        /// The host rule is named after the executable-name setting. An exception in the host step
        /// skips the accessory step. The empty catch silences both, so the program exits normally
        /// either way.
        /// </summary>
        static void Main(string[] args)
        {

            try
            {

                string ruleName = Properties.Settings.Default.HostAppName;
                // If HostAppPath is a rooted path, Path.Combine drops the Program Files part and
                // uses HostAppPath as it is.
                string app = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), Properties.Settings.Default.HostAppPath + @"\" + Properties.Settings.Default.HostAppName);

                // Aggiunge porta firewall per l'host
                SetAppFwRule(ruleName, app);

                // Aggiunge porta firewall per l'accessorio
                SetAccFwRule(Properties.Settings.Default.AccCode);

            }
            catch (Exception)
            {

            }

        }

        /// <summary>
        /// Crea regola in firewall per accorio
        /// </summary>
        static void SetAccFwRule(string accCode)
        {
            RegistryKey subKey = null;

            string folder = string.Empty;
            string ruleName = string.Empty;

            // Each known code sets a rule name and an executable path, mostly from a folder stored
            // in the registry. An unknown code leaves folder empty, so no rule is added. If a
            // subkey exists but lacks the named value, GetValue returns null and ToString throws,
            // and Main's catch receives that exception.
            switch (accCode)
            {
                case "P":
                    ruleName = "Profim(UDP)";
                    subKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Fimed\Profim2000");
                    if (subKey != null)
                        folder = Path.Combine(subKey.GetValue("Path Applicativo").ToString(), "Profim2000.exe");
                    break;
                case "I":
                    ruleName = "Infantia(UDP)";
                    subKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Fimed\Infantia");
                    if (subKey != null)
                        folder = Path.Combine(subKey.GetValue("Path Applicativo").ToString(), "Infantia.exe");
                    break;

                // Both codes map to the same rule name and executable.
                case "V":
                case "N":
                    ruleName = "Venere(UDP)";
                    subKey = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\VB and VBA Program Settings\Venere\Ambiente");
                    if (subKey != null)
                        folder = Path.Combine(subKey.GetValue("VENERE_WORK").ToString(), "Venere.exe");
                    break;

                case "H":
                    ruleName = "Phronesis(UDP)";
                    subKey = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\VALVIVEXItalia\Phronesis");
                    if (subKey != null)
                        folder = Path.Combine(subKey.GetValue("Path").ToString(), "phw.exe");
                    break;

                case "F":
                    ruleName = "SELTAREN(UDP)";
                    folder = Path.Combine(@"C:\WBASE\BIN", "seltaren5.exe");
                    break;

                case "C":
                    ruleName = "CCBasic(UDP)";
                    // When the folder search returns an empty string, Path.Combine gives just the
                    // bare file name. File.Exists then resolves that name against the current
                    // directory.
                    folder = Path.Combine(PathCCB.GetPercorsoCCBasic(), "CCBasic.exe");
                    break;

                case "D":
                    ruleName = "JALNENOR(UDP)";
                    folder = Path.Combine(@"C:\CYSALIN\DFDNET\BIN", "JALNENORNet.exe");
                    break;
            }


            // aggiunge regole in firewall
            if (!string.IsNullOrEmpty(folder) && File.Exists(folder))
                SetAppFwRule(ruleName, folder);


        }


        /// <summary>
        /// Crea regola in firewall per host
        /// </summary>
        static void SetAppFwRule(string ruleName, string app)
        {
            string netshArguments = string.Empty;
            string netshArguments_Test = string.Empty;
            string netshArguments_Update = string.Empty;

            string netshCommand = "netsh.exe";

            // A major version below 6 selects the legacy netsh firewall context with
            // allowedprogram entries; later versions use advfirewall rules. Each branch builds
            // three commands: an add, a show-by-name test, and a set that rewrites direction,
            // action and program.
            if (System.Environment.OSVersion.Version.Major < 6)
            {
                netshArguments = string.Format(@" firewall add allowedprogram ""{0}"" {1} ENABLE", app, ruleName);
                netshArguments_Test = string.Format(@" firewall show allowedprogram ""{0}""", ruleName);
                netshArguments_Update = string.Format(@" firewall set allowedprogram ""{0}"" {1} ENABLE", app, ruleName);
            }
            else
            {
                netshArguments = string.Format(@" advfirewall firewall add rule name={0} dir=in action=allow program=""{1}""", ruleName, app);
                netshArguments_Test = string.Format(CultureInfo.InvariantCulture, @" advfirewall firewall show rule name=""{0}""", ruleName);
                netshArguments_Update = string.Format(@" advfirewall firewall set rule name={0} new dir=in action=allow program=""{1}""", ruleName, app);
            }
          
            // Aggiunta in firewall regole
            if (isOnFirewallEnabled(netshCommand, netshArguments_Test))
                ExecuteCommand(netshCommand, netshArguments_Update);
            else
                ExecuteCommand(netshCommand, netshArguments);

        }

        /// <summary>
        /// Runs the show command hidden and scans its output line by line. It returns true at the
        /// first line that, with spaces removed, contains the English or localized enabled flag,
        /// for example "Enabled: Yes" becoming "Enabled:Yes". It returns false on start or read
        /// errors, or when no line matches, such as when no rule by that name exists.
        /// </summary>
        static bool isOnFirewallEnabled(string shellCommand, string arguments)
        {
            ProcessStartInfo psi = null;
            string output = string.Empty;
            try
            {
                using (Process process = new Process())
                {
                    psi = new ProcessStartInfo(shellCommand, arguments);
                    process.StartInfo = psi;

                    process.StartInfo.UseShellExecute = false;
                    process.StartInfo.CreateNoWindow = true;
                    process.StartInfo.RedirectStandardOutput = true;
                    process.Start();


                    // ReadLine returns null once netsh closes its output, which ends the scan.
                    while ((output = process.StandardOutput.ReadLine()) != null)
                    {
                        if (output.Replace(" ", string.Empty).Contains("Attivata:S") || output.Replace(" ", string.Empty).Contains("Enabled:Yes"))
                            return true;
                    }

                }
            }
            catch (Exception)
            {

            }

            return false;
        }


        /// <summary>
        /// Starts the command hidden and polls for exit without reading its output. It checks up to
        /// six times and sleeps 500 ms after each check that finds the process still running. It
        /// returns as soon as the process exits, or after about 3 seconds, leaving a slower process
        /// running.
        /// </summary>
        static void ExecuteCommand(string command, string arguments)
        {
            Process process = new Process();

            process.StartInfo.FileName = command;
            process.StartInfo.Arguments = arguments;
            process.StartInfo.UseShellExecute = false;
            process.StartInfo.CreateNoWindow = true;
            process.Start();

            int timeout = 0;

            do
            {
                // Counts checks. After the sixth check and its sleep, timeout equals 6 and the
                // loop ends.
                timeout++;

                if (process.HasExited)
                    break;

                Thread.Sleep(500);

            } while (timeout != 6);
        }
    }
}

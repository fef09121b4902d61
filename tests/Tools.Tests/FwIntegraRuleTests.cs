/*
 * Runs the fwIntegraRule program under Mono in a fresh folder. A netsh program from the test
 * output comes first on PATH, and Mono's machine registry is redirected to a folder of the test.
 * The tests then read back the rules that netsh lists. The AccCode setting in a copied config
 * chooses which accessory rule is written beside the rule for the host program. One test calls the
 * private isOnFirewallEnabled by reflection, with shell commands taking netsh's place.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using Xunit;

namespace Tools.Tests
{
    public class FwIntegraRuleTests
    {
        static FwIntegraRuleTests()
        {
            // Mono's Process.Start takes a program from PATH only when it is executable.
            Comune.Esegui("chmod", "+x netsh.exe", Comune.Bin);
        }

        // Runs fwIntegraRule.exe with the given AccCode in dir, netsh stand-in on PATH, Mono's
        // machine registry in dir/reg; returns its output.
        static string Avvia(string dir, string accCode)
        {
            string config = File.ReadAllText(Path.Combine(Comune.Bin, "fwIntegraRule.exe.config"));
            // Group 1 keeps everything from the AccCode name attribute through its value tag, and
            // only the text after it, up to the next <, is replaced by the code.
            config = Regex.Replace(config, "(name=\"AccCode\"[^>]*>\\s*<value>)[^<]*", "${1}" + accCode);
            // Overwrites any earlier copy, so the same folder can run the program twice.
            File.Copy(Path.Combine(Comune.Bin, "fwIntegraRule.exe"), Path.Combine(dir, "fwIntegraRule.exe"), true);
            File.WriteAllText(Path.Combine(dir, "fwIntegraRule.exe.config"), config);
            // Putting the output folder first on PATH makes netsh resolve to the copy there.
            // XDG_CONFIG_HOME matches the one Regole uses, so the program and the later listing
            // share the same config folder.
            return Comune.Esegui("mono", "fwIntegraRule.exe", dir, "PATH", Comune.Bin + ":" + Environment.GetEnvironmentVariable("PATH"),
                "XDG_CONFIG_HOME", Path.Combine(dir, "config"), "MONO_REGISTRY_PATH", Path.Combine(dir, "reg"));
        }

        static string Regole(string dir)
        {
            // Starts netsh through mono directly, with the same config folder as Avvia, and lists
            // every rule verbosely.
            return Comune.Esegui("mono", Path.Combine(Comune.Bin, "netsh.exe") + " advfirewall firewall show rule name=all verbose", dir,
                "XDG_CONFIG_HOME", Path.Combine(dir, "config"));
        }

        [Fact]
        public void HostRuleIsAddedThenUpdated()
        {
            string dir = Comune.NuovaCartella();
            // AccCode - asks for no accessory. The first run adds the host rule; the second must
            // update it rather than add another, as the single Rule Name match shows.
            Assert.Contains("Ok.", Avvia(dir, "-"));
            string seconda = Avvia(dir, "-");

            Assert.Contains("Updated 1 rule(s).", seconda);
            string regole = Regole(dir);
            Assert.Single(Regex.Matches(regole, "Rule Name: +valvivex.IntegraDOGE.Host.exe"));
            Assert.Matches(@"Program: +VALVIVEX\\Integra\\valvivex.IntegraDOGE.Host.exe", regole);
            Assert.Matches("Enabled: +Yes", regole);
        }

        [Theory]
        [InlineData("P", "Profim(UDP)", true, "")]
        [InlineData("I", "Infantia(UDP)", false, "")]
        [InlineData("C", "CCBasic(UDP)", true, "/")]
        [InlineData("C", "CCBasic(UDP)", true, "")]
        public void AccessoryRuleFollowsItsCode(string code, string rule, bool installed, string separator)
        {
            string dir = Comune.NuovaCartella();
            string app = Path.Combine(dir, "app");
            Directory.CreateDirectory(app);
            string reg = Path.Combine(dir, "reg", "LocalMachine");
            if (code == "P")
            {
                Comune.ValoreRegistro(reg, @"SOFTWARE\Fimed\Profim2000", "Path Applicativo", app);
                File.WriteAllText(Path.Combine(app, "Profim2000.exe"), "");
            }
            if (code == "C")
            {
                // InstallLocation with or without a closing separator names the install folder.
                Comune.ValoreRegistro(reg, @"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{8F762F07-6FB9-4F69-BF5A-C4479A023AAB}", "InstallLocation", app + separator);
                File.WriteAllText(Path.Combine(app, "ccbasic.ini"), "");
                File.WriteAllText(Path.Combine(app, "CCBasic.exe"), "");
            }

            Avvia(dir, code);

            string regole = Regole(dir);
            Assert.Contains("valvivex.IntegraDOGE.Host.exe", regole);
            // The rule's program path must be the app folder followed by /, whether or not
            // InstallLocation ended with a separator.
            if (installed)
                Assert.Matches("Rule Name: +" + Regex.Escape(rule) + "[\\s\\S]*Program: +" + Regex.Escape(app) + "/", regole);
            else
                Assert.DoesNotContain(rule, regole);
        }

        [Theory]
        [InlineData("printf 'Nome regola: x\\nAttivata:     Sì\\n'", true)]
        [InlineData("printf 'Rule Name: x\\nEnabled:     No\\n'", false)]
        [InlineData("exit 1", false)]
        public void NetshOutputTellsAnEnabledRule(string script, bool enabled)
        {
            // isOnFirewallEnabled takes a program and its arguments. Here /bin/sh -c stands for
            // netsh: only the Italian output with the rule enabled gives true, while the English
            // output with the rule disabled, or a failing command, gives false.
            MethodInfo m = typeof(fwIntegraRule.PathCCB).Assembly.GetType("fwIntegraRule.Program")
                .GetMethod("isOnFirewallEnabled", BindingFlags.Static | BindingFlags.NonPublic);
            Assert.Equal(enabled, m.Invoke(null, new object[] { "/bin/sh", "-c \"" + script + "\"" }));
        }
    }
}

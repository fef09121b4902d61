// Stand-in for Windows' netsh.exe, "advfirewall firewall" context only: add rule, set rule
// (values after "new"), show rule (name=… or name=all, optional verbose). The rules are kept,
// one per line as tab-separated key=value pairs, in %APPDATA%\netsh\firewall.rules
// ($XDG_CONFIG_HOME/netsh/firewall.rules under Mono). Answers in netsh's English wording.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace netsh
{
    /// <summary>
    /// Profiles, grouping, local and remote IP, protocol and edge traversal are printed as fixed
    /// values whatever the rule holds, while netsh reports each rule's own settings for these
    /// fields.
    /// </summary>
    static class Program
    {
        static string Store = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "netsh", "firewall.rules");

        static int Main(string[] args)
        {
            if (args.Length < 4 || !args[0].Equals("advfirewall", StringComparison.OrdinalIgnoreCase)
                || !args[1].Equals("firewall", StringComparison.OrdinalIgnoreCase) || !args[3].Equals("rule", StringComparison.OrdinalIgnoreCase))
            {
                Console.WriteLine("The following command was not found: " + string.Join(" ", args) + ".");
                return 1;
            }
            List<Dictionary<string, string>> rules = Load();
            int nuovo = Array.FindIndex(args, a => a.Equals("new", StringComparison.OrdinalIgnoreCase));
            Dictionary<string, string> filtro = Pairs(args.Skip(4).Take((nuovo < 0 ? args.Length : nuovo) - 4));
            string name;
            filtro.TryGetValue("name", out name);
            List<Dictionary<string, string>> trovate = rules.Where(r => name == "all" || filtro.All(f => r.ContainsKey(f.Key) && r[f.Key].Equals(f.Value, StringComparison.OrdinalIgnoreCase))).ToList();

            switch (args[2].ToLowerInvariant())
            {
                case "add":
                    if (name == null || !filtro.ContainsKey("dir") || !filtro.ContainsKey("action"))
                    {
                        Console.WriteLine("The syntax supplied for this command is not valid. Check help for the correct syntax.");
                        return 1;
                    }
                    if (!filtro.ContainsKey("enable"))
                        filtro["enable"] = "yes";
                    rules.Add(filtro);
                    Save(rules);
                    Console.WriteLine("Ok.");
                    return 0;

                case "set":
                    if (trovate.Count == 0)
                    {
                        Console.WriteLine("No rules match the specified criteria.");
                        return 1;
                    }
                    // netsh: without "new" (or with nothing after it) no change is made.
                    Dictionary<string, string> valori = nuovo < 0 ? new Dictionary<string, string>() : Pairs(args.Skip(nuovo + 1));
                    foreach (Dictionary<string, string> r in trovate)
                        foreach (KeyValuePair<string, string> v in valori)
                            r[v.Key] = v.Value;
                    Save(rules);
                    Console.WriteLine();
                    Console.WriteLine("Updated {0} rule(s).", valori.Count == 0 ? 0 : trovate.Count);
                    Console.WriteLine("Ok.");
                    return 0;

                case "show":
                    if (trovate.Count == 0)
                    {
                        Console.WriteLine("No rules match the specified criteria.");
                        return 1;
                    }
                    bool verbose = args.Any(a => a.Equals("verbose", StringComparison.OrdinalIgnoreCase));
                    foreach (Dictionary<string, string> r in trovate)
                    {
                        Console.WriteLine();
                        Riga("Rule Name:", r["name"]);
                        Console.WriteLine(new string('-', 70));
                        Riga("Enabled:", r["enable"] == "yes" ? "Yes" : "No");
                        Riga("Direction:", r["dir"] == "in" ? "In" : "Out");
                        Riga("Profiles:", "Domain,Private,Public");
                        Riga("Grouping:", "");
                        Riga("LocalIP:", "Any");
                        Riga("RemoteIP:", "Any");
                        Riga("Protocol:", "Any");
                        Riga("Edge traversal:", "No");
                        // Verbose adds only the Program line here, while netsh's verbose listing
                        // also shows further fields such as the rule's description and service.
                        if (verbose && r.ContainsKey("program"))
                            Riga("Program:", r["program"]);
                        Riga("Action:", r["action"] == "allow" ? "Allow" : r["action"] == "block" ? "Block" : "Bypass");
                    }
                    Console.WriteLine("Ok.");
                    Console.WriteLine();
                    return 0;
            }
            Console.WriteLine("The following command was not found: " + string.Join(" ", args) + ".");
            return 1;
        }

        static void Riga(string etichetta, string valore)
        {
            Console.WriteLine(etichetta.PadRight(38) + valore);
        }

        static Dictionary<string, string> Pairs(IEnumerable<string> args)
        {
            Dictionary<string, string> d = new Dictionary<string, string>();
            foreach (string a in args)
            {
                int i = a.IndexOf('=');
                if (i > 0)
                {
                    string k = a.Substring(0, i).ToLowerInvariant();
                    string v = a.Substring(i + 1);
                    d[k] = k == "name" || k == "program" ? v : v.ToLowerInvariant();
                }
            }
            return d;
        }

        static List<Dictionary<string, string>> Load()
        {
            if (!File.Exists(Store))
                return new List<Dictionary<string, string>>();
            return File.ReadAllLines(Store).Where(l => l.Length > 0).Select(l => Pairs(l.Split('\t'))).ToList();
        }

        static void Save(List<Dictionary<string, string>> rules)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Store));
            File.WriteAllLines(Store, rules.Select(r => string.Join("\t", r.Select(p => p.Key + "=" + p.Value))));
        }
    }
}

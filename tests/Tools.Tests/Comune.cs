using System;
using System.Diagnostics;
using System.IO;
using Xunit;

// The 019 dialog, Mono's registry path and the current directory are process-wide.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Tools.Tests
{
    static class Comune
    {
        internal static string Bin = AppDomain.CurrentDomain.BaseDirectory;

        internal static string NuovaCartella()
        {
            string d = Path.Combine(Path.GetTempPath(), "tools-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Directory.CreateDirectory(d);
            return d;
        }

        // Runs a command, returns its standard output; the environment names given are set.
        internal static string Esegui(string file, string args, string cwd, params string[] env)
        {
            ProcessStartInfo psi = new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = cwd };
            for (int i = 0; i < env.Length; i += 2)
                psi.EnvironmentVariables[env[i]] = env[i + 1];
            using (Process p = Process.Start(psi))
            {
                string o = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return o;
            }
        }

        // A value in Mono's file registry below root (the layout MONO_REGISTRY_PATH points at).
        internal static void ValoreRegistro(string root, string key, string name, string value)
        {
            string d = Path.Combine(root, key.ToLowerInvariant().Replace('\\', '/'));
            Directory.CreateDirectory(d);
            File.WriteAllText(Path.Combine(d, "values.xml"), "<values>\n<value name=\"" + name + "\" type=\"string\">" + value + "</value>\n</values>\n");
        }
    }
}

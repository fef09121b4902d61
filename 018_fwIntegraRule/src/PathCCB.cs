/*
 * Finds the installation folder of a program and returns it without a trailing separator, or an
 * empty string when nothing is found. GetPercorsoCCBasic tries several sources in order and keeps
 * the first hit. First it looks for a running process with the program's name. Next it reads four
 * uninstall registry entries through GetPathbyRegistry. Last it tries a fixed folder under Program
 * Files.
 */
using System.Diagnostics;
using System.IO;


using System;
using Microsoft.Win32;

namespace fwIntegraRule
{
    class PathCCB
    {
        /// <summary>
        /// Uninstall subkey names that are appended to either registry path. For each one, the
        /// native view is tried before the Wow6432Node view, and the current key is tried before
        /// the old one.
        /// </summary>
        internal static string KEY_PROGRAM = "{8F762F07-6FB9-4F69-BF5A-C4479A023AAB}";
        internal static string KEY_PROGRAM_OLD = "{D8434E37-C3F0-4776-B188-29A9B6BBF641}";
        internal static string KEY_PATH_PROGRAM = @"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\";
        internal static string KEY_PATH_PROGRAM_64 = @"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\";
        internal static string SUB_KEY_REGISTRY_PATH = @"InstallLocation";


        /// <summary>
        /// Any exception inside the search ends the whole search with an empty string, and the
        /// later fallbacks are not tried. This includes an exception from reading the main module
        /// of a matching process, or a non-string registry value.
        /// </summary>
        internal static string GetPercorsoCCBasic()
        {
            string Percorso = "";
            string retPercorso = string.Empty;
            bool trovato = false;
            try
            {

                Process[] localProcByName = Process.GetProcesses();

                foreach (Process thisprocess in localProcByName)
                {

                    // Process names come without the .exe extension. Comparing the upper-cased
                    // forms makes the match case-insensitive and returns the first matching
                    // process found.
                    if (thisprocess.ProcessName.ToUpper() == @"CCBasic".ToUpper())
                    {
                        retPercorso = Path.GetDirectoryName(thisprocess.MainModule.FileName);
                        trovato = true;
                        break;
                    }
                }

                if (!trovato)
                {
                    // Registry order: native view with the current key, Wow6432Node view with the
                    // current key, then the same two views with the old key.
                    Percorso = GetPathbyRegistry(KEY_PATH_PROGRAM + KEY_PROGRAM, SUB_KEY_REGISTRY_PATH);
                    if (!string.IsNullOrEmpty(Percorso))
                    {
                        // GetDirectoryName is applied to the ini path inside the folder, so a stored
                        // value like C:\App\CCB yields C:\App\CCB with or without a trailing backslash.
                        retPercorso = Path.GetDirectoryName(Path.Combine(Percorso, "ccbasic.ini"));
                        trovato = true;
                    }
                        }

                if (!trovato)
                {
                    Percorso = GetPathbyRegistry(KEY_PATH_PROGRAM_64 + KEY_PROGRAM, SUB_KEY_REGISTRY_PATH);

                    if (!string.IsNullOrEmpty(Percorso))
                    {
                        retPercorso = Path.GetDirectoryName(Path.Combine(Percorso, "ccbasic.ini"));
                        trovato = true;
                    }
                }
                if (!trovato)
                {
                    Percorso = GetPathbyRegistry(KEY_PATH_PROGRAM + KEY_PROGRAM_OLD, SUB_KEY_REGISTRY_PATH);
                    if (!string.IsNullOrEmpty(Percorso))
                    {
                        retPercorso = Path.GetDirectoryName(Path.Combine(Percorso, "ccbasic.ini"));
                        trovato = true;
                    }
                }

                if (!trovato)
                {
                    Percorso = GetPathbyRegistry(KEY_PATH_PROGRAM_64 + KEY_PROGRAM_OLD, SUB_KEY_REGISTRY_PATH);

                    if (!string.IsNullOrEmpty(Percorso))
                    {
                        retPercorso = Path.GetDirectoryName(Path.Combine(Percorso, "ccbasic.ini"));
                        trovato = true;
                    }
                }


                if (!trovato)
                {
                    // The folder is built by plain concatenation onto the Program Files path.
                    // File.Exists is checked on the ini file itself, and its directory is what
                    // gets returned.
                    Percorso = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\Cartella Clinica Basic\ccbasic.ini";
                    if (File.Exists(Percorso))
                    {
                        retPercorso = Path.GetDirectoryName(Percorso);
                        trovato = true;
                    }
                }

                if (!trovato)
                    retPercorso = string.Empty;
            }
            catch
            {
                retPercorso = string.Empty;
            }

            return retPercorso;
        }


        /// <summary>
        /// Reads a value from a full registry key path. Registry.GetValue returns null when the key
        /// is missing. The value is accepted only when an ini file exists directly inside that
        /// folder; otherwise this returns an empty string. A non-string value makes the cast throw,
        /// and the caller's catch turns that into an empty result.
        /// </summary>
        private static string GetPathbyRegistry(string keyName, string valueName)
        {
            string Percorso = "";
            Percorso = (string)Registry.GetValue(keyName, valueName, null);

            if (!string.IsNullOrEmpty(Percorso) && File.Exists(Percorso + @"\ccbasic.ini"))
            {
                return Percorso;
            }
            else
                return string.Empty;
        }


    }
}

/*
 * Extension helpers for strings and processes. One replaces typographic single quotes with ASCII
 * apostrophes. The other reads a process's full command line through a WMI query on Win32_Process
 * and splits it into arguments with the shell parser CommandLineToArgvW.
 */
namespace valvivex.Integra.Connector.Utility
{
    using System;
    using System.Diagnostics;
    using System.Management;
    using System.Runtime.InteropServices;

    public static class Extension
    {
        /// <summary>
        /// String UTF8 to standard char
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static string NormalizedForUTF8(this string value)
        {
            // Both the right (U+2019) and left (U+2018) curly quotes become an apostrophe, so
            // "it’s" becomes "it's"; a null string throws NullReferenceException.
            value = value.Replace('\u2019', '\'');
            return value.Replace('\u2018', '\'');
        }

        /// <summary>
        /// Recupero la commandline con privilegi elevati di un processo
        /// </summary>
        /// <param name="process"></param>
        /// <returns></returns>
        public static String[] GetCommandLine(this Process process)
        {
            // Returned as this empty array when the query finds no process or its CommandLine is
            // null.
            String[] commandLineArgs = new String[] { };

            using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(String.Format("select CommandLine from Win32_Process Where ProcessID = {0}", process.Id)))
            using (ManagementObjectCollection objects = searcher.Get())
            {
                foreach (ManagementObject obj in objects)
                    if (obj["CommandLine"] != null)
                        commandLineArgs = CommandLineToArgs((String)obj["CommandLine"]);
            }

            return commandLineArgs;
        }

        [DllImport("shell32.dll", SetLastError = true)]
        static extern IntPtr CommandLineToArgvW(
           [MarshalAs(UnmanagedType.LPWStr)] string lpCmdLine, out int pNumArgs);

        /// <summary>
        /// Conversione stringa commandline in array di argomenti
        /// </summary>
        /// <param name="commandLine"></param>
        /// <returns></returns>
        static String[] CommandLineToArgs(String commandLine)
        {
            int argc;
            // Splits using Windows quoting rules, e.g. prog.exe -x "a b" gives three items:
            // prog.exe, -x and a b; argc receives the count.
            var argv = CommandLineToArgvW(commandLine, out argc);
            if (argv == IntPtr.Zero)
                throw new Exception();
            try
            {
                var args = new string[argc];
                for (var i = 0; i < args.Length; i++)
                {
                    // argv is an array of argc pointers to UTF-16 strings, so item i sits at an
                    // offset of i times the pointer size.
                    var p = Marshal.ReadIntPtr(argv, i * IntPtr.Size);
                    args[i] = Marshal.PtrToStringUni(p);
                }

                return args;
            }
            finally
            {
                // The shell allocates the array and its strings as one block, so a single free in
                // finally releases everything, even if copying throws.
                Marshal.FreeHGlobal(argv);
            }
        }
    }
}

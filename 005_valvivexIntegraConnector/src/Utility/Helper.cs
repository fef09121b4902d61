/*
 * Static utilities for exception unwrapping, type ancestry checks, array chunking, and reading the
 * OS and executable versions. FindException and IsSubclass work together: FindException walks an
 * exception's InnerException chain and uses IsSubclass to test each type against the target. This
 * lets a caller find, for example, an endpoint failure wrapped inside other exceptions. The
 * version lookups log failures through Logger and return null instead of throwing.
 */
namespace valvivex.Integra.Connector.Utility
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;

    /// <summary>
    /// Helper 
    /// </summary>
    public class Helper
    {
        /// <summary>
        /// Ricerca una Exception all'interno dello stack delle Exception
        /// </summary>
        /// <param name="target"></param>
        /// <param name="exc"></param>
        /// <returns></returns>
        public static Exception FindException(Type target, Exception exc)
        {
            // Kept so the original exception can be returned when nothing in the chain matches;
            // callers must therefore check the type of the result again.
            var original = exc;
            var found = false;

            while (exc != null)
            {
                if (Helper.IsSubclass(target, exc.GetType()))
                {
                    found = true;
                    break;
                }
                else
                {
                    exc = exc.InnerException;
                }
            }

            return found ? exc : original;
        }

        /// <summary>
        /// Recupera il tipo di ereditarietà tra la classe target e la classe da controllare
        /// </summary>
        /// <param name="target"></param>
        /// <param name="toCheck"></param>
        /// <returns></returns>
        public static bool IsSubclass(Type target, Type toCheck)
        {
            // Walks toCheck and its base classes up to object, so a type counts as matching
            // itself; interfaces are not inspected, and a target of object never matches.
            while (toCheck != typeof(object))
            {
                // Generic types are compared by their definition, so a target of List<> matches
                // List<int> and any class derived from it.
                var current = toCheck.IsGenericType ? toCheck.GetGenericTypeDefinition() : toCheck;

                if (target == current)
                {
                    return true;
                }

                toCheck = toCheck.BaseType;
            }

            return false;
        }

        /// <summary>
        /// Divide un array di stringhe in blocchi della lunghezza indicata
        /// </summary>
        /// <param name="arrayString"></param>
        /// <param name="lengthToSplit"></param>
        /// <returns></returns>
        public static List<string[]> SplitStringArray(string[] arrayString, int lengthToSplit)
        {
            var tmpList = new List<string[]>();

            var totalLength = arrayString.Length;
            for (var i = 0; i < totalLength; i += lengthToSplit)
            {
                // Only the last chunk can be shorter. For example, 5 items split by 2 give chunks
                // of 2, 2 and 1: at i = 4, 5 < 6, so the length drops to 1 and the loop then ends.
                if (totalLength < i + lengthToSplit)
                {
                    lengthToSplit = totalLength - i;
                }

                var tmpArray = new string[lengthToSplit];

                Array.Copy(arrayString, i, tmpArray, 0, lengthToSplit);

                tmpList.Add(tmpArray);
            }

            return tmpList;
        }

        public static bool IsOSVistaOrGreater()
        {
            // Major version 6 is Vista, so any major version above 5 counts.
            return (Environment.OSVersion.Version.Major > 5);
        }

        /// <summary>
        /// Recupero della versione di prodotto
        /// </summary>
        /// <returns></returns>
        public static Version GetProductVersion()
        {
            try
            {
                // Looks for a running process with the name from GetProductFileName; if none is
                // running, the method returns null.
                var runningProductProcess = Process.GetProcessesByName(Helper.GetProductFileName()).FirstOrDefault();

                if (runningProductProcess != null)
                {
                    // A missing or non-numeric FileVersion throws here; the exception is logged
                    // and the method returns null.
                    return new Version(runningProductProcess.MainModule.FileVersionInfo.FileVersion);
                }
            }
            catch (Exception ex)
            {
                Logger.Current.Error(ex.Message, ex, 0);
            }

            return null;
        }

        /// <summary>
        /// Recupero del nome file del prodotto
        /// </summary>
        /// <returns></returns>
        public static string GetProductFileName()
        {
            const string appCode = "I";

            try
            {
                // appCode is a fixed constant, so the switch yields the name for its case; a code
                // that matched no case would give null.
                switch (appCode.ToUpper())
                {
                    case "I":
                        return "Infantia";
                    case "P":
                        return "Profim2000";
                    case "H":
                        return "Phw";
                    case "C":
                        return "CCbasic";
                    case "V":
                        return "Venere";
                    case "D":
                        return "JALNENORNet";
                    case "F":
                        return "SELTAREN5";
                }
            }
            catch (Exception ex)
            {
                Logger.Current.Error(ex.Message, ex, 0);
            }

            return null;
        }

        /// <summary>
        /// Recupero della versione dell'AddOn utilizzato da Adapter
        /// </summary>
        /// <returns></returns>
        public static Version GetAddOnVersion()
        {
            try
            {
                // Reads the version of the current process's host executable, not of this
                // assembly.
                return new Version(Process.GetCurrentProcess().MainModule.FileVersionInfo.FileVersion);
            }
            catch (Exception ex)
            {
                Logger.Current.Error(ex.Message, ex, 0);
            }

            return null;
        }
    }
}

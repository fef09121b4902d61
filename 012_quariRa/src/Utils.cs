/*
 * Helpers for the licensing data layer. They build Jet OLE DB connection strings for four database
 * files, run table, reader, scalar and non-query commands over OleDb, convert database nulls,
 * locate the host application folder and write exception logs. FolderDB is shared state:
 * GetConnectionString and ErrorLogger both fill it lazily from the DataPath key of the ini file
 * found through GetPercorsoCCBasic. Three of the four query helpers catch exceptions, pass them to
 * ErrorLogger and return null or nothing, so callers see a failure as a missing result rather than
 * an exception.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace quariRa
{
    internal static class Utils
    {
        #region Connessione
        /// <summary>
        /// An empty FolderDB means it has not been read yet, so the ini lookup runs on first use.
        /// If the key is missing, the read returns "" and is repeated on the next call. Example:
        /// DataPath Dati with Data3 gives Data Source Dati\Data3.ccb.
        /// </summary>
        internal static string GetConnectionString(TipoDbCCBasic tipo)
        {
            string dbPath = string.Empty;
            if (FolderDB == string.Empty)
            {
                FolderDB = IniFile.IniReadValue("Applicazione", "DataPath", Utils.GetPercorsoCCBasic() + "\\ccbasic.ini");
            }
            switch (tipo)
            {
                case TipoDbCCBasic.Data1:
                    dbPath = Path.Combine(FolderDB, "Data1.ccb");
                    break;

                case TipoDbCCBasic.Data3:
                    dbPath = Path.Combine(FolderDB, "Data3.ccb");
                    break;

                case TipoDbCCBasic.Data5:
                    dbPath = Path.Combine(FolderDB, "Data5.ccb");
                    break;

                case TipoDbCCBasic.Data6:
                    dbPath = Path.Combine(FolderDB, "Data6.ccb");
                    break;
            }

            return string.Format(@"Provider=MSDataShape;Data Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Persist Security Info=False;Jet OLEDB:Database Password={1}", dbPath, PasswordDB);
        }
        #endregion Connessione

        #region Query
        /// <summary>
        /// Parameters are added to the select command in list order, which matters because OleDb
        /// binds positional ? markers by order. On failure the exception is logged and null is
        /// returned, while a query with no rows gives an empty DataTable.
        /// </summary>
        internal static DataTable Execute(string query, string connString, IList<IDbDataParameter> parameters = null)
        {
            OleDbDataAdapter da = null;
            OleDbCommandBuilder cmdB = null;
            try
            {
                da = new OleDbDataAdapter(query, connString);
                cmdB = new OleDbCommandBuilder(da);

                if (parameters != null)
                {
                    foreach (IDbDataParameter item in parameters)
                    {
                        da.SelectCommand.Parameters.Add(item);
                    }
                }

                DataTable dt = new DataTable();
                da.Fill(dt);
                return dt;
            }
            catch (Exception ex)
            {
                ErrorLogger(ex);
            }
            finally
            {
                if (da != null) { da.Dispose(); }
                if (cmdB != null) { cmdB.Dispose(); }
            }
            return null;
        }
        /// <summary>
        /// The connection opened here closes only when the returned reader is closed, because of
        /// CommandBehavior.CloseConnection, so the caller owns the reader and must dispose it.
        /// Errors are not caught here, and an empty command text throws a plain Exception.
        /// </summary>
        internal static IDataReader ExecuteReader(string commandText, string connectionString, IList<IDbDataParameter> parameters)
        {
            if (string.IsNullOrEmpty(commandText))
            {
                throw new Exception();
            }

            OleDbConnection oleConn = new OleDbConnection(connectionString);
            oleConn.Open();

            OleDbCommand cmd = oleConn.CreateCommand();
            cmd.CommandText = commandText;
            if (parameters != null)
            {
                foreach (IDbDataParameter item in parameters)
                {
                    cmd.Parameters.Add(item);
                }
            }

            return cmd.ExecuteReader(CommandBehavior.CloseConnection);
        }

        /// <summary>
        /// Returns the first column of the first row, or null when there are no rows or the command
        /// fails (after logging). A database null comes back as DBNull, which GetValueOrDefault can
        /// convert.
        /// </summary>
        internal static object ExecuteScalar(string commandText, string connectionString, IList<IDbDataParameter> parameters)
        {
            if (string.IsNullOrEmpty(commandText))
            {
                throw new Exception();
            }

            object ret = null;

            OleDbConnection oleConn = new OleDbConnection(connectionString);
            OleDbCommand cmd = oleConn.CreateCommand();
            cmd.CommandText = commandText;

            if (parameters != null)
            {
                foreach (IDbDataParameter item in parameters)
                {
                    cmd.Parameters.Add(item);
                }
            }
            try
            {
                oleConn.Open();
                ret = cmd.ExecuteScalar();
            }
            catch (Exception ex)
            {
                ErrorLogger(ex);
            }
            finally
            {
                // Closing in finally releases the connection on both success and failure.
                oleConn.Close();
            }

            return ret;
        }

        /// <summary>
        /// Failures are logged and not rethrown, and nothing is returned to signal them to the
        /// caller.
        /// </summary>
        internal static void ExecuteNonQuery(string commandText, string connectionString, IList<IDbDataParameter> parameters)
        {
            OleDbConnection oleConn = new OleDbConnection(connectionString);
            try
            {
                oleConn.Open();

                OleDbCommand cmd = oleConn.CreateCommand();
                cmd.CommandText = commandText;

                if (parameters != null)
                {
                    foreach (IDbDataParameter item in parameters)
                    {
                        cmd.Parameters.Add(item);
                    }
                }
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                ErrorLogger(ex);
            }
            finally
            {
                if (oleConn != null && oleConn.State == ConnectionState.Open)
                {
                    oleConn.Close();
                }
            }
        }
        #endregion Query

        #region Cast
        /// <summary>
        /// Resolves the column by name, and GetOrdinal throws for an unknown name. The value is
        /// then converted by the object overload below.
        /// </summary>
        public static T GetValueOrDefault<T>(this IDataReader reader, string name)
        {
            int ordinal = reader.GetOrdinal(name);
            object value = GetValueOrDefault<T>(reader.GetValue(ordinal));

            if (value == null)
                return default(T);
            else
                return (T)value;
        }

        /// <summary>
        /// Null or DBNull becomes string.Empty when T is string and default(T) otherwise; for
        /// example, DBNull read as int gives 0. Other values are cast directly, so a short column
        /// read as int throws InvalidCastException on unboxing.
        /// </summary>
        public static T GetValueOrDefault<T>(object value)
        {
            if (value != null && value.GetType() != typeof(DBNull))
                return (T)value;

            if (typeof(T) == typeof(string))
            {
                value = string.Empty;
                return (T)value;
            }
            else
                return default(T);
        }
        #endregion Cast

        #region Utilities
        /// <summary>
        /// First looks for a running process with this name, compared case-insensitively through
        /// ToUpper, and returns the folder of its main module. Otherwise it returns a fixed folder
        /// under Program Files if the ini file exists there. Any failure, including no path found,
        /// is rethrown as a new Exception carrying only the original message.
        /// </summary>
        internal static string GetPercorsoCCBasic()
        {
            try
            {
                foreach (Process p in Process.GetProcesses())
                {
                    if (p.ProcessName.ToUpper() == "CCBasic".ToUpper())
                    {
                        return Path.GetDirectoryName(p.MainModule.FileName);
                    }
                }

                var filename = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\\Cartella Clinica Basic\\ccbasic.ini";

                if (File.Exists(filename))
                {
                    return Path.GetDirectoryName(filename);
                }
                throw new Exception("Percorso non trovato");
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }
        #endregion Utilities

        #region IntegraLogger

        /// <summary>
        /// Thin wrappers over the Win32 private profile functions for ini files.
        /// </summary>
        internal static class IniFile
        {

            [DllImport("kernel32", EntryPoint = "WritePrivateProfileString")]
            private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);
            [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
            private static extern int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath);

            internal static void IniWriteValue(string Section, string Key, string Value, string path)
            {
                WritePrivateProfileString(Section, Key, Value, path);
            }
            /// <summary>
            /// Values longer than the 255-character buffer are truncated, and a missing key or file
            /// yields the empty default.
            /// </summary>
            internal static string IniReadValue(string Section, string Key, string path)
            {
                StringBuilder temp = new StringBuilder(255);

                GetPrivateProfileString(Section, Key, "", temp, 255, path);
                return temp.ToString();
            }
        }

        /// <summary>
        /// Appends one block per exception to a daily file under FolderDB\Log, creating the folder
        /// when needed; the day and month in the file name are not zero-padded. FolderDB is filled
        /// here too when empty, so logging works before any connection string is built.
        /// GetPercorsoCCBasic is called here and throws if no folder is found, so a logging call
        /// can itself throw.
        /// </summary>
        internal static void ErrorLogger(Exception ex)
        {
            string folder = IniFile.IniReadValue("Integra", "IntegraLicLog", Utils.GetPercorsoCCBasic() + "\\ccbasic.ini");
            StreamWriter sw = null;

            if (FolderDB == string.Empty)
            {
                FolderDB = IniFile.IniReadValue("Applicazione", "DataPath", Utils.GetPercorsoCCBasic() + "\\ccbasic.ini");
            }

            string Year = System.DateTime.Now.Year.ToString();
            string Month = System.DateTime.Now.Month.ToString();

            string Day = System.DateTime.Now.Day.ToString();
            string fileDate = Day + "-" + Month + "-" + Year;

            if (!Directory.Exists(FolderDB + @"\Log"))
            {
                Directory.CreateDirectory(FolderDB + @"\Log");
            }
            sw = new StreamWriter(FolderDB + @"\Log\IntegraLic_ErrorLog_" + fileDate + ".txt", true);

            sw.WriteLine("==================================================================================");
            sw.WriteLine("Timestamp: '" + DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToLongTimeString() + "'");
            sw.WriteLine("Exception: '" + ex.GetType().Name + "'");
            sw.WriteLine("Message: '" + ex.Message + "'");
            sw.WriteLine("Source: '" + ex.Source + "'");
            sw.WriteLine("Stack Trace: ");
            sw.WriteLine(ex.StackTrace);
            sw.WriteLine("==================================================================================");


            sw.Flush();
            if (sw != null)
            {
                sw.Dispose();
                sw.Close();
            }
        }
        #endregion IntegraLogger

        #region Static Fields Utilities
        internal static string PasswordDB = "DB_PASSWORD_PLACEHOLDER";
        /// <summary>
        /// Each member selects one database file in GetConnectionString.
        /// </summary>
        internal enum TipoDbCCBasic
        {
            Data1,
            Data3,
            Data5,
            Data6
        }
        /// <summary>
        /// Equals day zero of OLE Automation dates.
        /// </summary>
        internal static DateTime MinDateCCBasic = new DateTime(1899, 12, 30);

        /// <summary>
        /// Empty means the data folder has not been read from the ini file yet; shared by
        /// GetConnectionString and ErrorLogger.
        /// </summary>
        internal static string FolderDB = "";
        #endregion Static Fields Utilities
    }
}

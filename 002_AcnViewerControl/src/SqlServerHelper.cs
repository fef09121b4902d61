/*
 * Lists SQL Server instances visible on the network and wraps each one in SqlInstanceInfo, a
 * copyable record that sorts by server name.
 */
using System;
using System.Collections.Generic;
using System.Data.Sql;
using System.Linq;

namespace AcnViewerControl
{
    internal class SqlServerHelper
    {
        /// <summary>
        /// A null name keeps every row; otherwise instance names are compared case-insensitively
        /// through ToLower. Rows are keyed by server name, so a server with several matching
        /// instances keeps only the first. Any exception returns null instead of a list.
        /// </summary>
        public static List<SqlInstanceInfo> GetInstanceList(string name)
        {
            try
            {
                Dictionary<string, SqlInstanceInfo> lista = new Dictionary<string, SqlInstanceInfo>();
                SqlDataSourceEnumerator instanza =
                    SqlDataSourceEnumerator.Instance;
                System.Data.DataTable tabella = instanza.GetDataSources();
                SqlInstanceInfo element = new SqlInstanceInfo();
                foreach (System.Data.DataRow riga in tabella.Rows)
                {
                    if (name == null ||
                        riga[1].ToString().ToLower() == name.ToLower())
                    {
                        if (!lista.ContainsKey(riga[0].ToString()))
                        {
                            element = new SqlInstanceInfo();
                            // Columns are read by position as server name, instance name,
                            // clustered flag and version, which is the order GetDataSources
                            // returns.
                            element.ServerName = riga[0].ToString();
                            element.InstanceName = riga[1].ToString();
                            element.IsClustered = riga[2].ToString();
                            element.Version = riga[3].ToString();
                            lista.Add(element.ServerName, element);
                        }
                    }
                }
                return lista.Values.ToList();
            }
            catch { return null; }
        }
    }

    public class SqlInstanceInfo : ICloneable, IComparable
    {
        /// <summary>
        /// Starting every property at empty keeps ToString and CompareTo free of null until a
        /// caller sets one.
        /// </summary>
        public SqlInstanceInfo()
        {
            ServerName = String.Empty;
            InstanceName = String.Empty;
            IsClustered = String.Empty;
            Version = String.Empty;
        }

        public override string ToString()
        {
            return ServerName;
        }

        #region Membri ICloneable

        public object Clone()
        {
            SqlInstanceInfo istanzaClone = new SqlInstanceInfo();
            istanzaClone.ServerName = ServerName;
            istanzaClone.InstanceName = InstanceName;
            istanzaClone.IsClustered = IsClustered;
            istanzaClone.Version = Version;
            return istanzaClone;
        }

        #endregion

        #region Membri IComparable

        public int CompareTo(object obj)
        {
            // A null or non-SqlInstanceInfo argument throws; otherwise the order follows the
            // culture-sensitive string comparison of ServerName.
            if (!(obj is SqlInstanceInfo))
                throw new Exception("Istanza SqlServerList non valida");
            return ServerName.CompareTo(
                (obj as SqlInstanceInfo).ServerName);
        }

        #endregion

        public string ServerName { get; set; }
        public string InstanceName { get; set; }
        public string IsClustered { get; set; }
        public string Version { get; set; }
    }
}

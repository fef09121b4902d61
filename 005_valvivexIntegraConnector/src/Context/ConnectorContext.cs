/*
 * Holds connector settings for the whole process. Current lazily creates one instance under a
 * lock, and each property reads or writes a typed value in a shared dictionary under its own fixed
 * key. A value never set reads as its type's default, so the string properties return null and
 * IsMdR returns false until they are assigned.
 */
namespace valvivex.Integra.Connector.Context
{
    using valvivex.Integra.Connector.Cfg;
    using System.Collections.Generic;

    public class ConnectorContext : IConnectorConfiguration
    {
        /// <summary>
        /// Static, so the values live for the whole process; only the keys declared below are
        /// written, each always with the same type.
        /// </summary>
        static Dictionary<string, object> _configuration;

        private static object _lock = new object();

        #region [   Constructors   ]

        /// <summary>
        /// Called only from Current; it replaces the static dictionary, so running it a second time
        /// would drop every stored value.
        /// </summary>
        private ConnectorContext()
        {
            _configuration = new Dictionary<string, object>();
        }

        #endregion

        #region [   Fields   ]

        private static ConnectorContext _currentInstance;

        private const string APP_CODE_KEY = "AppCode";
        private const string PROJECT_NAME_KEY = "ProjectName";
        private const string PROJECT_IDENTIFIER_KEY = "ProjectIdentifier";
        private const string HOST_NAME_KEY = "HostName";
        private const string HOST_PATH_KEY = "HostPath";
        private const string IS_MDR_KEY = "IsMdR";
        private const string AIS_CONNECTOR_SESSION_KEY = "AISConnectorSession";
        #endregion

        #region [   Public Properties   ]

        /// <summary>
        /// Singleton Instance 
        /// </summary>
        public static ConnectorContext Current
        {
            get
            {
                if (_currentInstance == null)
                {
                    lock (_lock)
                    {
                        // Second check inside the lock: a thread that waited while another thread
                        // created the instance must not create a second one.
                        if (_currentInstance == null)
                        {
                            _currentInstance = new ConnectorContext();
                        }
                    }
                }
                return _currentInstance;
            }
        }
        #endregion

        #region [   Private Methods   ]

        T Get<T>(string key)
        {
            // A missing key yields default(T), so IsMdR before any assignment gives false; the
            // cast holds because each key is only ever written with one type.
            return _configuration.ContainsKey(key) ? (T)_configuration[key] : default(T);
        }

        void Set<T>(string key, T value)
        {
            // Overwrites an existing key instead of calling Add, which would throw on a duplicate
            // key; assigning null to a string property stores null and reads back as null.
            if (_configuration.ContainsKey(key))
            {
                _configuration[key] = value;
            }
            else
            {
                _configuration.Add(key, value);
            }
        }

        #endregion

        #region [   Public properties   ]

        public string AppCode
        {
            get { return Get<string>(APP_CODE_KEY); }
            set { Set<string>(APP_CODE_KEY, value); }
        }

        public string ProjectName
        {
            get { return Get<string>(PROJECT_NAME_KEY); }
            set { Set<string>(PROJECT_NAME_KEY, value); }
        }

        public string ProjectIdentifier
        {
            get { return Get<string>(PROJECT_IDENTIFIER_KEY); }
            set { Set<string>(PROJECT_IDENTIFIER_KEY, value); }
        }

        public string HostName
        {
            get { return Get<string>(HOST_NAME_KEY); }
            set { Set<string>(HOST_NAME_KEY, value); }
        }

        public string HostPath
        {
            get { return Get<string>(HOST_PATH_KEY); }
            set { Set<string>(HOST_PATH_KEY, value); }
        }

        public bool IsMdR
        {
            get { return Get<bool>(IS_MDR_KEY); }
            set { Set<bool>(IS_MDR_KEY, value); }
        }

        public string AISConnectorSession
        {
            get { return Get<string>(AIS_CONNECTOR_SESSION_KEY); }
            set { Set<string>(AIS_CONNECTOR_SESSION_KEY, value); }
        }

        #endregion
    }
}

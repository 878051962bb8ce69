/*
 * Holds process-wide static switches for debug behaviour, plus the DebugUser credential holder.
 * Some properties are computed from private constants, some read and write static fields, and
 * several accessors throw InDebugConfigurationException on every access, so callers must not touch
 * them. SetDebugUser ties two pieces of state together: it stores a DebugUser and switches
 * AutomaticLogon on in one step.
 */
using NLog;
using System;
using pelnevio.Common.Logging;

namespace pelnevio.Common.Utilities
{

    public class DebugSettings
    {
        /// <summary>
        /// One logger shared by the whole class, built from the NLog logger named after the current
        /// class.
        /// </summary>
        private readonly static LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());

        #region Configuration-specific Items

        #region Standard State-Related Items
        private const bool _SHOWDEBUGCOMMANDS = true;
        private const bool _LOCALCACHE = true;
        private const DebugLogLevels _LOGDOWNTO = DebugLogLevels.DebugLevel;
        private static bool _HOLDSHIFTFORDEVMODE = true;
        private const bool _DISABLEDEBUGMODE = false;
        private static bool _DisableCollectionCaching = false;
        private static bool _SkipLoginPassword = false;
        #endregion
        #region Alternate State-Related Memebers

        public static string CosmosDBEmulatorMasterKey = "<cosmos-db-emulator-key>";

        private static DebugUser _DebugUser = null;

        private static ApiEndpoints _WebApiEndpoint = ApiEndpoints.Debug;
        private static bool _AutomaticLogon = true;
        private static bool _OnlyTestEmailSending = false;
        private static bool _ShowDeveloperTools = false;

        #endregion

        #endregion

        public static void SetPreselectedAccessPoint(string accesspointURI) { }

        #region Configuration Access & Exception
        /// <summary>
        /// Thrown by the accessors below that throw unconditionally; its message is fixed and it
        /// carries no inner exception.
        /// </summary>
        public class InDebugConfigurationException : Exception
        {
            public InDebugConfigurationException() : base("This functionality is only available in Debug configuration") { }
        }
        #endregion

        public static bool DisableCollectionCaching
        {
            get
            {
                return false;
            }
            set
            {
                _DisableCollectionCaching = value;

            }
        }

        /// <summary>
        /// Plain read and write of a static field that starts false and is shared by the whole
        /// process.
        /// </summary>
        public static bool SkipLoginPassword
        {
            get
            {
                return DebugSettings._SkipLoginPassword;
            }

            set
            {
                _SkipLoginPassword = value;
            }
        }

        #region State
        public enum DebugLogLevels
        {
            TraceLevel,
            DebugLevel,
            InfoLevel
        }

        /// <summary>
        /// _DISABLEDEBUGMODE is the constant false, so InDebugMode is false, and so are
        /// UseDevTemplates, IgnoreMaintenanceStatus and ShowDebugCommands, which all return
        /// InDebugMode.
        /// </summary>
        public static bool InDebugMode => _DISABLEDEBUGMODE;

        public static bool UseDevTemplates => InDebugMode;
        public static bool HoldShiftForDevMode
        {
            get
            {
                return true;
            }

            set
            {
                _HOLDSHIFTFORDEVMODE = value;
            }


        }
        /// <summary>
        /// Backed by a constant, so it is always true and cannot be changed at run time.
        /// </summary>
        public static bool UseLocalCache => _LOCALCACHE;

        public static bool IgnoreMaintenanceStatus => InDebugMode;

        public static bool ShowDebugCommands => InDebugMode;

        /// <summary>
        /// Like the other accessors that throw, this getter always raises
        /// InDebugConfigurationException, so any read needs a catch around it.
        /// </summary>
        public static DebugUser DebugUser
        {
            get
            {
                throw new InDebugConfigurationException();
            }
        }

        /// <summary>
        /// Setting a user also enables automatic logon, and a second call replaces the previous
        /// DebugUser instead of keeping both.
        /// </summary>
        public static void SetDebugUser(string name, string pw)
        {
            _DebugUser = new DebugUser(name, pw);
            AutomaticLogon = true;
        }
        public static int DebugDelay
        {
            get
            {
                throw new InDebugConfigurationException();
            }
        }

        public static int DebugDelayFrequent
        {
            get
            {
                throw new InDebugConfigurationException();
            }
        }

        public static int UIDebugDelay
        {
            get
            {
                throw new InDebugConfigurationException();
            }
        }

        public enum ApiEndpoints
        {
            Stable,
            Debug,
            Local
        }


        /// <summary>
        /// Both the getter and the setter throw, so this property can neither read nor change the
        /// endpoint.
        /// </summary>
        public static ApiEndpoints WebApiEndpoint
        {
            get
            {
                throw new InDebugConfigurationException();
            }
            set
            {
                throw new InDebugConfigurationException();
            }
        }

        public static bool UseCosmosDBEmulator
        {
            get
            {
                throw new InDebugConfigurationException();
            }
        }

        public static bool ResetClientSettings
        {
            get
            {
                throw new InDebugConfigurationException();
            }
        }

        /// <summary>
        /// Starts true and is also switched on by SetDebugUser.
        /// </summary>
        public static bool AutomaticLogon
        {
            get
            {
                return _AutomaticLogon;
            }

            set
            {
                _AutomaticLogon = value;
            }
        }

        public static bool OnlyTestEmailSending
        {
            get
            {
                return false;
            }

            set
            {
                _OnlyTestEmailSending = value;
            }
        }

        public static bool ShowDeveloperTools
        {
            get
            {
                return _ShowDeveloperTools;
            }
            set
            {
                _ShowDeveloperTools = value;
            }
        }



        public static string AutomaticAccessPointSelection => throw new InDebugConfigurationException();
        /// <summary>
        /// The explicit values 0 to 2 keep each member's number fixed even if members are
        /// reordered, which matters wherever the value is stored as an integer.
        /// </summary>
        public enum DebugOverrides
        {
            UseApplicationSettings = 0,
            ForceEnable = 1,
            ForceDisable = 2
        }
        #endregion
    }

    /// <summary>
    /// A plain credential holder with public mutable fields; the constructor takes the username
    /// first and the password second.
    /// </summary>
    public class DebugUser
    {
        public string Password;
        public string Username;

        public DebugUser(string username, string password)
        {
            Password = password;
            Username = username;

        }
    }

}

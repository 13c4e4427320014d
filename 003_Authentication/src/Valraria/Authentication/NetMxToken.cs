/*
 * Builds and caches, in static fields, connection strings and system credentials from the values
 * NetMaConfig reads. Each getter first runs its Init method, which creates a NetMaConfig only
 * while a cached field is null, then copies the cached values into the caller's ref arguments, so
 * the registry is read once for each group after the first successful call. Each connection group
 * holds a SQL login string and a Windows trusted connection string for the same server and
 * database.
 */
namespace Valraria.Authentication
{
    internal class NetMxToken
    {
        private static string _connectionString = null;
        private static string _connectionStringWindows = null;
        private static string _connectionMaConfigString = null;
        private static string _connectionMaConfigStringWindows = null;
        private static string _systemUserId = null;
        private static string _systemPassword = null;

        /// <summary>
        /// Values passed in through the ref arguments are ignored and overwritten.
        /// </summary>
        internal static void GetTokenConnectionStrings(ref string SqlConnectionString, ref string WindowsConnectionString)
        {
            InitConnectionStrings();

            SqlConnectionString = _connectionString;
            WindowsConnectionString = _connectionStringWindows;
        }

        internal static void GetMaConfigConnectionStrings(ref string SqlConnectionString, ref string WindowsConnectionString)
        {
            InitMaConfigConnectionStrings();
            SqlConnectionString = _connectionMaConfigString;
            WindowsConnectionString = _connectionMaConfigStringWindows;
        }

        internal static void GetSystemCredentials(ref string SqlUserId, ref string SqlPassword)
        {
            InitSystemCredentials();
            SqlUserId = _systemUserId;
            SqlPassword = _systemPassword;
        }
        
        private static void InitConnectionStrings() {
            if (_connectionString == null || _connectionStringWindows == null)
            {
                string password, server, database;
                var netmaconfig = new NetMaConfig();
                var userid = netmaconfig.GetTokenCredentials(out password, out server, out database);
                // With server S, database D and user U, the first string is
                // SERVER=S;DATABASE=D;UID=U;PASSWORD=... and the Windows string drops the login
                // for Trusted_Connection=yes. Blank token values are not replaced here.
                _connectionString = string.Format("SERVER={0};DATABASE={1};UID={2};PASSWORD={3}", server, database, userid, password);
                _connectionStringWindows = string.Format("SERVER={0};DATABASE={1};Trusted_Connection=yes;", server, database);
            }
        }

        private static void InitMaConfigConnectionStrings()
        {
            if (_connectionMaConfigString == null || _connectionMaConfigStringWindows == null)
            {
                string password, server, database;
                var netmaconfig = new NetMaConfig();
                var userid = netmaconfig.GetMaConfigCredentials(out password, out server, out database);
                // A stored but empty id or password is replaced by a fixed fallback, unlike the
                // token strings above.
                if (userid.Length == 0) {
                    userid = "MACONFIG";
                }
                if (password.Length == 0) {
                    password = "<maconfig-password>";
                }
                _connectionMaConfigString = string.Format("SERVER={0};DATABASE={1};UID={2};PASSWORD={3}", server, database, userid, password);
                _connectionMaConfigStringWindows = string.Format("SERVER={0};DATABASE={1};Trusted_Connection=yes;", server, database);
            }
        }

        private static void InitSystemCredentials()
        {
            // Empty strings count as loaded, so a blank system id is cached and returned as empty.
            if (_systemUserId == null || _systemPassword == null)
            {
                string password;
                var netmaconfig = new NetMaConfig();
                var userid = netmaconfig.GetSystemCredentials(out password);
                _systemUserId = userid;
                _systemPassword = password;
            }
        }
    }
}
